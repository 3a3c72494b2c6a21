''' <summary>
''' How the bars lie: Vertical stacks them from the top, each growing to the right over a scale
''' underneath; Horizontal sets them side by side from the left, each growing upward beside a scale
''' at the left.
''' </summary>
Public Enum BarOrientation
    Vertical
    Horizontal
End Enum

''' <summary>
''' The scale strip beside the bars: Min at one end, Max at the other, lined up with the part of
''' each bar the scale spans.
''' </summary>
Public Class BarLimits
    Inherits Control

    Public Max As NumberOrString
    Public Min As NumberOrString
    Public LimitsPen As Color
    Public LimitsBackground As Color
    Public ShowLabels As Boolean
    Public ShowValues As Boolean
    Public Orientation As BarOrientation

    Public Sub New()
        Size = New Size(40, 20)
        SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer, True)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        If Not LimitsBackground.IsEmpty Then g.Clear(LimitsBackground)
        ' The bars lie inside the single border of their container.
        Dim rect As Rectangle = ClientRectangle
        If Orientation = BarOrientation.Horizontal Then rect.Inflate(0, -1) Else rect.Inflate(-1, 0)
        Dim area As Rectangle = SingleBar.ScaleArea(rect, Orientation, Font, ShowLabels, ShowValues)
        Dim pen As Color = LimitsPen
        If LimitsPen.IsEmpty Then
            pen = ForeColor
        End If
        Dim h As Integer = Font.Height
        Using p As New Pen(pen)
            If Orientation = BarOrientation.Horizontal Then
                Dim x As Integer = ClientRectangle.Right - 1
                g.DrawLine(p, x, area.Top, x, area.Bottom - 1)
                g.DrawLine(p, x - 4, area.Top, x, area.Top)
                g.DrawLine(p, x - 4, area.Bottom - 1, x, area.Bottom - 1)
                TextRenderer.DrawText(g, Max.n.ToString(), Font, New Rectangle(0, Math.Max(0, area.Top - h \ 2), x - 4, h), pen, TextFormatFlags.Right)
                TextRenderer.DrawText(g, Min.n.ToString(), Font, New Rectangle(0, Math.Min(Height - h, area.Bottom - h \ 2), x - 4, h), pen, TextFormatFlags.Right)
            Else
                g.DrawLine(p, area.Left, 0, area.Right - 1, 0)
                g.DrawLine(p, area.Left, 0, area.Left, 4)
                g.DrawLine(p, area.Right - 1, 0, area.Right - 1, 4)
                TextRenderer.DrawText(g, Min.n.ToString(), Font, New Point(area.Left, 4), pen)
                Dim w As Integer = TextRenderer.MeasureText(Max.n.ToString(), Font).Width
                TextRenderer.DrawText(g, Max.n.ToString(), Font, New Point(area.Right - w, 4), pen)
            End If
        End Using
    End Sub

End Class
