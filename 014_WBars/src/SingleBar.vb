''' <summary>
''' One bar of the BARS widget. The scale and the look are Shared, so every bar of every BARS widget
''' draws against the same Max and Min. The bar fills from its Origin to its Value in the pen of the
''' range the value is in (above HighLimit, below LowLimit, or between them), with its label at the
''' start of the scale and its value text at the end.
''' </summary>
Public Class SingleBar
    Inherits Control

    Public Shared Appearance As WidgetControl.Appearance = WidgetControl.Appearance.Standard
    Public Shared Background As Color
    Public Shared SingleBarWidth As Integer = 20
    Public Shared LabelBackground As Color
    Public Shared LabelPen As Color
    Public Shared Max As Double = 100
    Public Shared Min As Double = 0
    Public Shared ShowLabels As Boolean
    Public Shared ShowValues As Boolean
    Public Shared ValueBackground As Color
    Public Shared ValuePen As Color

    Public Orientation As BarOrientation
    Public BarLabel As String = String.Empty
    Public Origin As Double
    Public Logarithmic As Boolean
    Public HighLimit As Double = 100
    Public LowLimit As Double = 0
    Public HighPen As Color = Color.Red
    Public LowPen As Color = Color.Blue
    Public MiddlePen As Color = Color.Green
    Public OriginPen As Color = Color.Black
    Public AlarmRanges As String = String.Empty
    Public AlarmType As WBars.BarsAlarmType

    Private m_owner As WBars
    Private m_value As New NumberOrString(0.0)
    Private m_range As String = "middle"

    Public Sub New(ByVal owner As WBars)
        m_owner = owner
        SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer, True)
    End Sub

    Public Property Value() As NumberOrString
        Get
            Return m_value
        End Get
        Set(ByVal value As NumberOrString)
            m_value = value
            ' The alarm goes off when the value enters a range that AlarmRanges names.
            Dim range As String = RangeOfValue()
            If range <> m_range Then
                m_range = range
                If Array.IndexOf(AlarmRanges.ToLower.Split(" "c, ","c), range) >= 0 Then
                    If AlarmType = WBars.BarsAlarmType.Beep Then
                        Media.SystemSounds.Beep.Play()
                    Else
                        WidgetManagement.BPW_log_event(m_owner, 0, "ALARM")
                    End If
                End If
            End If
            Invalidate()
        End Set
    End Property

    Private Function RangeOfValue() As String
        If m_value.n > HighLimit Then Return "high"
        If m_value.n < LowLimit Then Return "low"
        Return "middle"
    End Function

    ''' <summary>
    ''' The part of a bar (or of the limits strip beside it) that the scale spans: the label strip
    ''' lies at the Min end and the value strip at the Max end.
    ''' </summary>
    Friend Shared Function ScaleArea(ByVal rect As Rectangle, ByVal orientation As BarOrientation, ByVal font As Font, ByVal labels As Boolean, ByVal values As Boolean) As Rectangle
        If orientation = BarOrientation.Horizontal Then
            If values Then rect = Rectangle.FromLTRB(rect.Left, rect.Top + font.Height, rect.Right, rect.Bottom)
            If labels Then rect = Rectangle.FromLTRB(rect.Left, rect.Top, rect.Right, rect.Bottom - font.Height)
        Else
            Dim textWidth As Integer = TextRenderer.MeasureText("000000", font).Width
            If labels Then rect = Rectangle.FromLTRB(rect.Left + textWidth, rect.Top, rect.Right, rect.Bottom)
            If values Then rect = Rectangle.FromLTRB(rect.Left, rect.Top, rect.Right - textWidth, rect.Bottom)
        End If
        Return rect
    End Function

    ''' <summary>
    ''' Where v lies on the scale, from 0 at Min to 1 at Max.
    ''' </summary>
    Private Function Fraction(ByVal v As Double) As Double
        Dim f As Double
        If Logarithmic Then
            f = (Math.Log10(v) - Math.Log10(Min)) / (Math.Log10(Max) - Math.Log10(Min))
        Else
            f = (v - Min) / (Max - Min)
        End If
        If Not f > 0 Then Return 0
        Return Math.Min(f, 1)
    End Function

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        If Not Background.IsEmpty Then g.Clear(Background)
        Dim area As Rectangle = ScaleArea(ClientRectangle, Orientation, Font, ShowLabels, ShowValues)
        Dim thickness As Integer = SingleBarWidth
        Dim fromPos, toPos As Integer
        Dim bar, labelRect, valueRect As Rectangle
        If Orientation = BarOrientation.Horizontal Then
            ' The bar stands in the middle of its slot and grows upward.
            thickness = Math.Min(thickness, area.Width)
            fromPos = area.Bottom - CInt(Fraction(Origin) * area.Height)
            toPos = area.Bottom - CInt(Fraction(m_value.n) * area.Height)
            bar = Rectangle.FromLTRB(area.Left + (area.Width - thickness) \ 2, Math.Min(fromPos, toPos), area.Left + (area.Width + thickness) \ 2, Math.Max(fromPos, toPos))
            labelRect = Rectangle.FromLTRB(area.Left, area.Bottom, area.Right, ClientRectangle.Bottom)
            valueRect = Rectangle.FromLTRB(area.Left, ClientRectangle.Top, area.Right, area.Top)
        Else
            ' The bar lies in the middle of its slot and grows to the right.
            thickness = Math.Min(thickness, area.Height)
            fromPos = area.Left + CInt(Fraction(Origin) * area.Width)
            toPos = area.Left + CInt(Fraction(m_value.n) * area.Width)
            bar = Rectangle.FromLTRB(Math.Min(fromPos, toPos), area.Top + (area.Height - thickness) \ 2, Math.Max(fromPos, toPos), area.Top + (area.Height + thickness) \ 2)
            labelRect = Rectangle.FromLTRB(ClientRectangle.Left, area.Top, area.Left, area.Bottom)
            valueRect = Rectangle.FromLTRB(area.Right, area.Top, ClientRectangle.Right, area.Bottom)
        End If

        Dim pen As Color = MiddlePen
        If RangeOfValue() = "high" Then pen = HighPen
        If RangeOfValue() = "low" Then pen = LowPen
        If bar.Width > 0 AndAlso bar.Height > 0 Then
            If Appearance = WidgetControl.Appearance.Custom Then
                Dim mode As Drawing2D.LinearGradientMode = Drawing2D.LinearGradientMode.Vertical
                If Orientation = BarOrientation.Horizontal Then
                    mode = Drawing2D.LinearGradientMode.Horizontal
                End If
                Using b As New Drawing2D.LinearGradientBrush(bar, ControlPaint.LightLight(pen), pen, mode)
                    g.FillRectangle(b, bar)
                End Using
            Else
                Using b As New SolidBrush(pen)
                    g.FillRectangle(b, bar)
                End Using
            End If
        End If

        ' The origin line crosses the bar's slot, on the last line of the scale at the most.
        Using p As New Pen(OriginPen)
            If Orientation = BarOrientation.Horizontal Then
                g.DrawLine(p, bar.Left - 2, Math.Min(fromPos, area.Bottom - 1), bar.Right + 1, Math.Min(fromPos, area.Bottom - 1))
            Else
                g.DrawLine(p, Math.Min(fromPos, area.Right - 1), bar.Top - 2, Math.Min(fromPos, area.Right - 1), bar.Bottom + 1)
            End If
        End Using

        If ShowLabels Then DrawText(g, BarLabel, labelRect, LabelPen, LabelBackground)
        If ShowValues Then DrawText(g, m_value.s, valueRect, ValuePen, ValueBackground)
    End Sub

    Private Sub DrawText(ByVal g As Graphics, ByVal text As String, ByVal rect As Rectangle, ByVal pen As Color, ByVal back As Color)
        If Not back.IsEmpty Then
            Using b As New SolidBrush(back)
                g.FillRectangle(b, rect)
            End Using
        End If
        If pen.IsEmpty Then
            pen = ForeColor
        End If
        TextRenderer.DrawText(g, text, Font, rect, pen, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
    End Sub

End Class
