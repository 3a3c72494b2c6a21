''' <summary>
''' Font metrics and the borders and buttons that the self-drawn widgets paint.
''' </summary>
Public NotInheritable Class CustomDrawing
    Private Const AverageSample As String = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The average character width of the font in pixels, at least 1.
    ''' </summary>
    Public Shared Function FontWidth(ByVal ctrl As Control, ByVal font As Font) As Integer
        Dim f As Font = font
        If f Is Nothing Then
            f = Control.DefaultFont
        End If
        Using bmp As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(bmp)
            Dim w As Single = g.MeasureString(AverageSample, f, PointF.Empty, StringFormat.GenericTypographic).Width
            Return Math.Max(1, CInt(Math.Round(w / AverageSample.Length)))
        End Using
    End Function

    ''' <summary>
    ''' The height of one line of the font in pixels.
    ''' </summary>
    Public Shared Function FontHeight(ByVal ctrl As Control, ByVal font As Font) As Integer
        If font Is Nothing Then
            Return Control.DefaultFont.Height
        End If
        Return font.Height
    End Function

    ''' <summary>
    ''' The space in pixels the font's designer puts between lines beyond its ascent and descent.
    ''' </summary>
    Public Shared Function FontExternalLeading(ByVal ctrl As Control, ByVal font As Font) As Integer
        Dim f As Font = font
        If f Is Nothing Then
            f = Control.DefaultFont
        End If
        Dim ff As FontFamily = f.FontFamily
        Dim spacing As Integer = ff.GetLineSpacing(f.Style)
        Dim cell As Integer = ff.GetCellAscent(f.Style) + ff.GetCellDescent(f.Style)
        If spacing <= cell Then Return 0
        Using bmp As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(bmp)
            Return CInt(f.GetHeight(g) * (spacing - cell) / spacing)
        End Using
    End Function

    ''' <summary>
    ''' A sunken 3D border, or a plain one in the given colour when it is not Color.Empty.
    ''' </summary>
    Public Shared Sub RenderBorder(ByVal g As Graphics, ByVal rect As Rectangle, ByVal borderColor As Color)
        If borderColor.IsEmpty Then
            ControlPaint.DrawBorder3D(g, rect, Border3DStyle.Sunken)
        Else
            Using p As New Pen(borderColor)
                g.DrawRectangle(p, rect)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Fills the button face with the background and, with a border, frames it raised or pushed.
    ''' </summary>
    Public Shared Sub RenderButton(ByVal g As Graphics, ByVal rect As Rectangle, ByVal background As Color, ByVal state As ButtonState, ByVal border As Boolean)
        Using b As New SolidBrush(background)
            g.FillRectangle(b, rect)
        End Using
        If Not border Then Return
        If (state And ButtonState.Pushed) = ButtonState.Pushed Then
            ControlPaint.DrawBorder3D(g, rect, Border3DStyle.Sunken)
        ElseIf (state And ButtonState.Flat) = ButtonState.Flat Then
            ControlPaint.DrawBorder3D(g, rect, Border3DStyle.Flat)
        Else
            ControlPaint.DrawBorder3D(g, rect, Border3DStyle.Raised)
        End If
    End Sub
End Class
