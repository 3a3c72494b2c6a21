''' <summary>
''' Tests of the BARS widget that set attributes through WidgetSharedLibrary.Attribute (the helpers
''' A and R), then check the values read back, the codes from WidgetManagement.GetLastError and what
''' is actually drawn. NewBars puts the widget on a shown, topmost form at the screen origin so that
''' Longest can copy its pixels from the screen. Fills divides the count from Longest by the first
''' bar's slot size. Before each set that is meant to fail, the tests clear the last error with
''' Report_Error(ERR_NO_ERROR), so a leftover code cannot make the assertion pass. Each test closes
''' its form at the end.
''' </summary>
Public Class BarsTests
    ' A BARS widget, started as the Screen Builder does, on a shown form.
    Private Shared Function NewBars() As WBars.WBars
        Dim w As New WBars.WBars()
        w.Initialize()
        w.Name = "BARS1"
        ' Manual placement at the screen origin and TopMost keep the widget uncovered and on
        ' screen, because Longest reads screen pixels, not the control's own drawing.
        Dim f As New Form With {.StartPosition = FormStartPosition.Manual, .Location = Point.Empty, .ClientSize = New Size(420, 420), .TopMost = True}
        f.Controls.Add(w)
        f.Show()
        Return w
    End Function

    Private Shared Sub A(w As Object, name As String, value As Object)
        WidgetSharedLibrary.Attribute(w, name) = value
    End Sub

    Private Shared Function R(w As Object, name As String) As Object
        Return WidgetSharedLibrary.Attribute(w, name)
    End Function

    ''' <summary>
    ''' i indexes the panel's Controls collection, which follows the collection's order and not
    ''' screen position. Fills uses the size of bar 0 as the slot for every bar.
    ''' </summary>
    Private Shared Function Bar(w As Control, Optional i As Integer = 0) As Control
        Return Bars(w).Controls(i)
    End Function

    ' The panel holding the bars.
    Private Shared Function Bars(w As Control) As Panel
        ' Returns the first Panel child, or Nothing if there is none; Bar would then fail with a
        ' NullReferenceException.
        For Each c As Control In w.Controls
            Dim p As Panel = TryCast(c, Panel)
            If p IsNot Nothing Then Return p
        Next
        Return Nothing
    End Function

    ' The longest run of colour c in one column (alongY) or one row of the widget as drawn on screen.
    Private Shared Function Longest(w As Control, c As Color, alongY As Boolean) As Integer
        ' Refresh and about 100 ms of message pumping let the paint reach the screen before it is
        ' copied.
        w.FindForm().Refresh()
        For i As Integer = 1 To 10 : Application.DoEvents() : Threading.Thread.Sleep(10) : Next
        Dim best As Integer
        Using bmp As New Bitmap(w.Width, w.Height), g As Graphics = Graphics.FromImage(bmp)
            g.CopyFromScreen(w.PointToScreen(Point.Empty), Point.Empty, bmp.Size)
            ' By default each line is a row (one per pixel of height, scanned across the width);
            ' alongY swaps this so each line is a column.
            Dim across As Integer = bmp.Height, along As Integer = bmp.Width
            If alongY Then
                across = bmp.Width
                along = bmp.Height
            End If
            For a As Integer = 0 To across - 1
                Dim n As Integer = 0
                For b As Integer = 0 To along - 1
                    Dim pixel As Color
                    If alongY Then
                        pixel = bmp.GetPixel(a, b)
                    Else
                        pixel = bmp.GetPixel(b, a)
                    End If
                    ' n counts every pixel of colour c in the line, whether or not they touch, and
                    ' is never reset. Comparing ToArgb values lets named colours match the
                    ' captured pixels.
                    If pixel.ToArgb() = c.ToArgb() Then n += 1
                Next
                best = Math.Max(best, n)
            Next
        End Using
        Return best
    End Function

    Private Shared Sub Fills(w As Control, c As Color, part As Double, Optional alongY As Boolean = True)
        Dim slot As Integer = Bar(w).Width
        If alongY Then slot = Bar(w).Height
        ' The tolerance is ±0.03 of the slot. For example, with a 400-pixel slot and part 0.75,
        ' the count must lie between 288 and 312.
        Assert.InRange(Longest(w, c, alongY) / slot, part - 0.03, part + 0.03)
    End Sub

    <Fact>
    Public Sub BarsAndValuesReadBackAndDrawToLength()
        Dim w = NewBars()
        A(w, "BAR COUNT", 3)
        WidgetManagement.Report_Error(Errors.ERR_NO_ERROR)
        ' Zero bars is out of range: the set must give DB_ED_RNGOVR and leave the count at 3.
        A(w, "BAR COUNT", 0)
        Assert.Equal(Errors.DB_ED_RNGOVR, WidgetManagement.GetLastError())
        Assert.Equal(3, R(w, "BAR COUNT"))
        A(w, "CURRENT BAR", 2)
        A(w, "VALUE", New NumberOrString(75))
        Assert.Equal(2, R(w, "CURRENT BAR"))
        ' CURRENT BAR is 1-based here: bar 2 takes the 75, and bars 1 and 3 keep 50 and 0.
        Assert.Equal(New Double() {50, 75, 0}, R(w, "RVALUES"))
        A(w, "RVALUES", New Double() {10, 20.5, 30})
        ' SVALUES formats each value with one decimal, so 10 reads back as "10.0".
        Assert.Equal(New String() {"10.0", "20.5", "30.0"}, R(w, "SVALUES"))
        A(w, "IVALUES", New Integer() {1, 2})
        Dim values As New List(Of Double)
        For Each v As NumberOrString In R(w, "VALUES")
            values.Add(v.n)
        Next
        ' Two IVALUES for three bars change only the first two; the third keeps 30.
        Assert.Equal(New Double() {1, 2, 30}, values)
        w.Initialize() ' keeps the bars in order, as BAR COUNT adds them
        Dim right As Control = Bar(w)
        For Each c As Control In Bars(w).Controls
            If c.Left > right.Left Then right = c
        Next
        ' The bar furthest right must hold the last value, so values and on-screen order agree.
        Assert.Equal(30.0, CType(right, WBars.SingleBar).Value.n)
        A(w, "CURRENT BAR", 2)
        A(w, "SVALUE", "42")
        Assert.Equal(42, R(w, "IVALUE"))
        A(w, "RVALUE", 12.5)
        Assert.Equal(12.5, CType(R(w, "VALUE"), NumberOrString).n)

        A(w, "BAR COUNT", 1)
        A(w, "MIDDLE PEN", Color.Green)
        A(w, "VALUE", New NumberOrString(75))
        ' 75 filling 3/4 of the slot relies on the default scale being 0 to 100.
        Fills(w, Color.Green, 0.75)
        w.FindForm().Close()
    End Sub

    <Fact>
    Public Sub ScaleFollowsMaximumAutoScaleLogarithmicAndOrigin()
        Dim w = NewBars()
        A(w, "MIDDLE PEN", Color.Green)
        ' With the high limit at 1000, 150 stays in the middle range and is drawn in MIDDLE PEN
        ' rather than HIGH PEN.
        A(w, "HIGH LIMIT", 1000.0)
        A(w, "MAXIMUM", New NumberOrString(200))
        A(w, "VALUE", New NumberOrString(150))
        Assert.Equal(200, R(w, "IMAXIMUM"))
        Fills(w, Color.Green, 0.75)

        ' AutoScale widens the drawn scale too: 150 of 0-400 fills 3/8.
        A(w, "BAR COUNT", 2)
        A(w, "AUTO SCALE", True)
        A(w, "CURRENT BAR", 2)
        A(w, "VALUE", New NumberOrString(400))
        ' AUTO SCALE lets bar 2's value of 400 widen the maximum. The scale stays at 400 after the
        ' count drops to one bar, so bar 1's 150 fills 150/400 = 0.375.
        Assert.Equal(400.0, R(w, "RMAXIMUM"))
        A(w, "CURRENT BAR", 1)
        A(w, "BAR COUNT", 1)
        Fills(w, Color.Green, 0.375)

        ' Origin: the bar runs from the origin to the value.
        A(w, "ORIGIN", 300.0)
        Assert.Equal(300.0, R(w, "ORIGIN"))
        ' A bar from the origin 300 down to 150 is 150 long out of 400, which again gives 0.375.
        Fills(w, Color.Green, 0.375)

        ' Logarithmic, for every bar and for bars added later: 100 on 1-1000 lies at 2/3 (the
        ' bars at 1 draw nothing); zero and negative values are refused.
        A(w, "ORIGIN", 1.0)
        A(w, "AUTO SCALE", False)
        A(w, "RMINIMUM", 1.0)
        A(w, "RMAXIMUM", 1000.0)
        A(w, "BAR COUNT", 2)
        A(w, "LOGARITHMIC", True)
        A(w, "RVALUES", New Double() {1, 100})
        ' On a log scale from 1 to 1000, 100 lies at log 100 / log 1000 = 2/3. The origin is 1, so
        ' the bar starts at the scale's bottom.
        Fills(w, Color.Green, 2 / 3)
        A(w, "BAR COUNT", 3)
        ' Bar 3, added after LOGARITHMIC was set, must also be drawn on the log scale.
        A(w, "RVALUES", New Double() {1, 1, 100})
        Fills(w, Color.Green, 2 / 3)
        WidgetManagement.Report_Error(Errors.ERR_NO_ERROR)
        A(w, "VALUE", New NumberOrString(-5))
        Assert.Equal(Errors.LOG_NEGATIVE, WidgetManagement.GetLastError())
        ' The refused -5 leaves the current bar (bar 1, chosen earlier) at 1.
        Assert.Equal(1.0, R(w, "RVALUE"))
        w.FindForm().Close()
    End Sub

    <Fact>
    Public Sub LimitsChooseThePenAndAlarmsRaiseEvents()
        Dim w = NewBars()
        A(w, "HIGH LIMIT", 80.0)
        A(w, "LOW LIMIT", 20.0)
        A(w, "HIGH PEN", Color.Red)
        A(w, "LOW PEN", Color.Blue)
        A(w, "MIDDLE PEN", Color.Green)
        A(w, "ORIGIN PEN", Color.Magenta)
        Assert.Equal(80.0, R(w, "HIGH LIMIT"))
        Assert.Equal(Color.Blue, R(w, "LOW PEN"))
        A(w, "VALUE", New NumberOrString(90))
        ' 90 is above HIGH LIMIT 80, so it is drawn in HIGH PEN; 10 is below LOW LIMIT 20, so it
        ' is drawn in LOW PEN.
        Fills(w, Color.Red, 0.9)
        A(w, "VALUE", New NumberOrString(10))
        Fills(w, Color.Blue, 0.1)
        ' The origin mark in ORIGIN PEN is checked along rows, as a short line of 5 to 40 pixels.
        Assert.InRange(Longest(w, Color.Magenta, False), 5, 40)

        WidgetManagement.SysQueueEvents = True
        Dim flushed = WidgetManagement.SysFlushQueuedEvents
        A(w, "ALARM RANGES", "high, low")
        A(w, "ALARM TYPE", WBars.WBars.BarsAlarmType.Event)
        Assert.Equal("high, low", R(w, "ALARM RANGES"))
        A(w, "VALUE", New NumberOrString(50))
        A(w, "VALUE", New NumberOrString(95))
        A(w, "VALUE", New NumberOrString(99))
        ' The values 50, 95 and 99 must queue exactly one ALARM: entering the high range raises
        ' it, while staying there raises nothing.
        Assert.Equal(New String() {"BARS1", "ALARM"}, WidgetManagement.SysQueuedEvent())
        Assert.Empty(WidgetManagement.SysQueuedEvent())
        WidgetManagement.SysQueueEvents = False
        WidgetManagement.Report_Error(Errors.ERR_NO_ERROR)
        A(w, "ALARM RANGES", "up")
        ' "up" is not a range name, so the set gives V_SYNTAX.
        Assert.Equal(Errors.V_SYNTAX, WidgetManagement.GetLastError())
        w.FindForm().Close()
    End Sub

    <Fact>
    Public Sub LabelsLimitsOrientationAndLayout()
        Dim w = NewBars()
        A(w, "MIDDLE PEN", Color.Green)
        A(w, "BAR LABEL", "Tank")
        A(w, "LABEL BACKGROUND", Color.Yellow)
        A(w, "VALUE BACKGROUND", Color.Cyan)
        A(w, "SHOW LABELS", True)
        A(w, "SHOW VALUES", True)
        A(w, "VALUE", New NumberOrString(100))
        Assert.Equal("Tank", R(w, "BAR LABEL"))
        ' The label and the value take a line each from the bar's slot.
        Assert.InRange(Longest(w, Color.Green, True), Bar(w).Height - 2 * w.Font.Height - 2, Bar(w).Height - 2 * w.Font.Height + 2)
        Assert.InRange(Longest(w, Color.Yellow, True), w.Font.Height - 1, w.Font.Height)
        Assert.InRange(Longest(w, Color.Cyan, True), w.Font.Height - 1, w.Font.Height)

        A(w, "LIMITS PEN", Color.Magenta)
        Assert.True(Longest(w, Color.Magenta, True) > 100)
        A(w, "SHOW LIMITS", False)
        Assert.Equal(0, Longest(w, Color.Magenta, True))

        A(w, "SHOW LABELS", False)
        A(w, "SHOW VALUES", False)
        A(w, "ORIENTATION", WBars.BarOrientation.Vertical)
        A(w, "VALUE", New NumberOrString(75))
        ' With Vertical orientation the fill is measured along a row against the bar's width.
        Fills(w, Color.Green, 0.75, False)
        A(w, "BAR WIDTH", 10)
        Assert.Equal(10, Longest(w, Color.Green, True))

        A(w, "ORIENTATION", WBars.BarOrientation.Horizontal)
        A(w, "BAR COUNT", 20)
        A(w, "BAR SEPARATION", 30)
        Assert.False(R(w, "AUTO POSITION"))
        Assert.Equal(40, Bar(w).Width)
        WidgetManagement.Report_Error(Errors.ERR_NO_ERROR)
        A(w, "BAR SEPARATION", 2000)
        ' 2000 is out of range, and the separation keeps 30.
        Assert.Equal(Errors.DB_ED_RNGOVR, WidgetManagement.GetLastError())
        Assert.Equal(30, R(w, "BAR SEPARATION"))
        A(w, "SCROLLABLE", True)
        A(w, "FIRST BAR", 15)
        Assert.Equal(15, R(w, "FIRST BAR"))
        ' FIRST BAR 15 scrolls the panel; WinForms reports a scrolled position as a negative
        ' AutoScrollPosition.
        Assert.True(Bars(w).AutoScrollPosition.X < 0)
        A(w, "AUTO POSITION", True)
        Assert.False(R(w, "SCROLLABLE"))
        ' AUTO POSITION must turn SCROLLABLE off and shrink the bars below the 40 pixels they had.
        Assert.True(Bar(w).Width < 40)
        w.FindForm().Close()
    End Sub
End Class
