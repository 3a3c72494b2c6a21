''' <summary>
''' Drives WXYGraph only through attribute names, as the interpreter does, and checks each result
''' three ways: by reading attributes back, by the last error WidgetManagement recorded, and by
''' counting pixels of chosen colours in a DrawToBitmap render. Put, A, Read and Fails wrap
''' attribute access, and Count renders. BareAxes strips the axis decoration so that only the traces
''' or markers can carry a counted colour. CURRENT TRACE and CURRENT AXIS select what later
''' attributes address, so the order of the pairs passed to Put matters.
''' </summary>
Public Class XYGraphTests
    ''' <summary>
    ''' Count depends on these colours appearing only where a test assigns them as pens.
    ''' </summary>
    Private Shared ReadOnly Ink As Color = Color.FromArgb(10, 200, 90)
    Private Shared ReadOnly Ink2 As Color = Color.FromArgb(200, 30, 150)

    Private Shared Function NewGraph() As WXYGraph.WXYGraph
        Dim g As New WXYGraph.WXYGraph()
        ' At 400 by 300, the centre is (200, 150), which the click and orientation tests rely on.
        g.Size = New Size(400, 300)
        Return g
    End Function

    Private Shared Sub Put(g As Object, ParamArray nameValue() As Object)
        ' Pairs are applied in order, so a selector such as CURRENT TRACE takes effect for the
        ' pairs after it in the same call.
        For i As Integer = 0 To nameValue.Length - 1 Step 2
            WidgetSharedLibrary.Attribute(g, nameValue(i)) = nameValue(i + 1)
        Next
    End Sub

    ' Reads an attribute; enumerations read as their numbers, as they are set.
    Private Shared Function A(g As Object, name As String) As Object
        Dim v = WidgetSharedLibrary.Attribute(g, name)
        If TypeOf v Is [Enum] Then Return CInt(v)
        Return v
    End Function

    ' Reads several attributes as A does.
    Private Shared Function Read(g As Object, ParamArray names() As String) As Object()
        Dim values(names.Length - 1) As Object
        For i As Integer = 0 To names.Length - 1
            values(i) = A(g, names(i))
        Next
        Return values
    End Function

    Private Shared Function Fails(g As Object, name As String, value As Object) As Errors
        ' Clearing the error first makes GetLastError report only what this Put caused, not an
        ' error left by an earlier call.
        WidgetManagement.Report_Error(Errors.ERR_NO_ERROR)
        Put(g, name, value)
        Return WidgetManagement.GetLastError()
    End Function

    ' Pixels of colour c in the drawn graph; at gets their mean position.
    Private Shared Function Count(g As Control, c As Color, Optional ByRef at As PointF = Nothing) As Integer
        ' Each call renders afresh, so the count reflects the attributes as they are now.
        Using bmp As New Bitmap(g.Width, g.Height)
            g.DrawToBitmap(bmp, New Rectangle(Point.Empty, bmp.Size))
            Dim n As Integer, sx As Double, sy As Double
            For y As Integer = 0 To bmp.Height - 1
                For x As Integer = 0 To bmp.Width - 1
                    ' Pixels must match all of ARGB exactly, so pixels blended with another colour
                    ' are not counted.
                    If bmp.GetPixel(x, y).ToArgb() = c.ToArgb() Then n += 1 : sx += x : sy += y
                Next
            Next
            ' When nothing matches, at is left unchanged, which avoids dividing by zero.
            If n > 0 Then at = New PointF(CSng(sx / n), CSng(sy / n))
            Return n
        End Using
    End Function

    ' Hides the ticks, numbers and labels of both axes.
    Private Shared Sub BareAxes(g As Object)
        For Each axis As Integer In {0, 1}
            Put(g, "CURRENT AXIS", axis, "SHOW TICKS", False, "SHOW NUMBERING", False, "AXIS LABEL", "")
        Next
    End Sub

    <Fact>
    Public Sub TracesPlotInTheirPenWithSymbolsAndLabels()
        Dim g = NewGraph()
        ' TRACE PEN applies to trace 2, selected just before. With no data yet, no Ink is drawn.
        Put(g, "RANGE", 10.0, "TRACE COUNT", 2, "CURRENT TRACE", 2, "TRACE PEN", Ink)
        Assert.Equal(0, Count(g, Ink))
        ' The values read back converted: X as Singles, and Y as Integers, where 0.8 becomes 1 and
        ' 0.2 and 0.4 become 0.
        Put(g, "IXDATA", New Integer() {1, 5, 9}, "RYDATA", New Single() {0.2F, 0.8F, 0.4F})
        Assert.Equal(3, A(g, "VALID POINTS"))
        Assert.Equal(New Single() {1, 5, 9}, A(g, "XDATA"))
        Assert.Equal(New Integer() {0, 1, 0}, A(g, "IYDATA"))
        Dim lines = Count(g, Ink)
        Assert.True(lines > 0)
        Put(g, "POINT SYMBOL", -3)
        Assert.Equal(-3, A(g, "POINT SYMBOL"))
        Dim symbols = Count(g, Ink)
        ' Symbol -3 must draw some Ink, but fewer pixels than the connecting lines did.
        Assert.InRange(symbols, 1, lines - 1)
        Put(g, "TRACE LABEL", "volts")
        Assert.True(Count(g, Ink) > symbols)
        Put(g, "TRACE VISIBLE", False)
        Assert.Equal(0, Count(g, Ink))
        ' 50 points exceeds the 3 loaded, and 16 is past the allowed symbols. A trace count of 0
        ' is rejected, as is trace 3 when only 2 exist.
        Assert.Equal(Errors.VALUE_OUT_OF_RANGE, Fails(g, "VALID POINTS", 50))
        Assert.Equal(Errors.VALUE_OUT_OF_RANGE, Fails(g, "POINT SYMBOL", 16))
        Assert.Equal(Errors.VALUE_OUT_OF_RANGE, Fails(g, "TRACE COUNT", 0))
        Assert.Equal(Errors.VALUE_OUT_OF_RANGE, Fails(g, "CURRENT TRACE", 3))
        Put(g, "VALID POINTS", 2)
        Assert.Equal(2, A(g, "VALID POINTS"))
        ' SharedX: X values go to trace 1, and trace 2 pairs its Y values with them.
        Put(g, "SHARED X", True, "XDATA", New Single() {1, 2, 3, 4}, "YDATA", New Single() {4, 3, 2, 1})
        ' With SHARED X, trace 2 takes four valid points from the four X values, which themselves
        ' are stored on trace 1.
        Assert.Equal(4, A(g, "VALID POINTS"))
        Put(g, "CURRENT TRACE", 1)
        Assert.Equal(New Single() {1, 2, 3, 4}, A(g, "XDATA"))
    End Sub

    <Fact>
    Public Sub AxesReadBackDrawTicksAndNumbersAndRejectBadValues()
        Dim g = NewGraph()
        ' Every setting after CURRENT AXIS 1 applies to that axis. MINOR TICKS is passed as a
        ' Short and reads back as one.
        Put(g, "PEN", Ink, "CURRENT AXIS", 1, "ORIGIN", -5.0, "RANGE", 10.0, "AUTO TICK", False, "TICK SPACING", 2.5,
            "TICK ORIGIN", 1.0, "MINOR TICKS", 3S, "NUMBER FORMAT", 1, "AXIS LABEL", "volts")
        Assert.Equal(New Object() {1, -5.0, 10.0, False, 2.5, 1.0, 3S, 1, "volts", Ink},
                     Read(g, "CURRENT AXIS", "ORIGIN", "RANGE", "AUTO TICK", "TICK SPACING", "TICK ORIGIN", "MINOR TICKS",
                          "NUMBER FORMAT", "AXIS LABEL", "PEN"))
        ' A range of zero, 101 minor ticks and a tick spacing of zero are each rejected.
        Assert.Equal(Errors.VALUE_OUT_OF_RANGE, Fails(g, "RANGE", 0.0))
        Assert.Equal(Errors.VALUE_OUT_OF_RANGE, Fails(g, "MINOR TICKS", 101S))
        Assert.Equal(Errors.VALUE_OUT_OF_RANGE, Fails(g, "TICK SPACING", 0.0))
        Assert.True(Count(g, Ink) > 0)
        ' Once BareAxes has run no Ink remains, so the ticks, numbers and label were the only
        ' things drawn in PEN.
        BareAxes(g)
        Assert.Equal(0, Count(g, Ink))

        ' AutoScale widens the X axis to the data.
        Put(g, "CURRENT AXIS", 0, "AUTO SCALE", True, "XDATA", New Single() {2, 8, -3})
        ' The data spans -3 to 8, so the origin becomes -3 and the range 8 - (-3) = 11.
        Assert.Equal(-3.0, A(g, "ORIGIN"))
        Assert.Equal(11.0, A(g, "RANGE"))
        ' A negative range turns the axis round.
        Put(g, "AUTO SCALE", False, "RANGE", -10.0)
        Assert.Equal(-10.0, A(g, "RANGE"))

        ' Time labels pad each part after the first to two digits.
        Dim axis = GetType(WXYGraph.WXYGraph).GetProperty("m_XAxis", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(g)
        Dim label = axis.GetType().GetMethod("FormatToString")
        Assert.Equal("1:05", label.Invoke(axis, New Object() {65.0, WXYGraph.WXYGraph.XYGraphNumberFormat.Minutes, 0}))
        Assert.Equal("0:01:05", label.Invoke(axis, New Object() {65.0, WXYGraph.WXYGraph.XYGraphNumberFormat.Hours, 0}))
        Assert.Equal("0:00:01:05", label.Invoke(axis, New Object() {65.0, WXYGraph.WXYGraph.XYGraphNumberFormat.Days, 0}))

        ' A logarithmic X axis of 2 decades from 10 shows points up to 1000.
        Put(g, "AUTO SCALE", False, "LOGARITHMIC", True)
        ' The origin, which was -3, reads 1.0 after the switch. An origin of 0 is then refused
        ' with INVALID_GRAPH_ORIGIN.
        Assert.Equal(1.0, A(g, "ORIGIN"))
        Assert.Equal(Errors.INVALID_GRAPH_ORIGIN, Fails(g, "ORIGIN", 0.0))
        Put(g, "ORIGIN", 10.0, "RANGE", 2.0, "TRACE PEN", Ink,
            "XDATA", New Single() {200, 500, 800}, "YDATA", New Single() {1, 2, 3})
        ' The points at 200, 500 and 800 lie inside 10 to 1000, so they must draw Ink.
        Assert.True(Count(g, Ink) > 0)

        ' Its grid reaches the window's end from any origin, and whether it turned logarithmic
        ' before or after its origin and range were set.
        Put(g, "TRACE VISIBLE", False, "GRID PEN", Ink2, "SHOW GRID", 1, "ORIGIN", 1.0)
        Dim grid = Count(g, Ink2)
        Put(g, "ORIGIN", 100.0)
        Assert.Equal(grid, Count(g, Ink2))
        ' Here the origin and range are set while the axis is linear, and only then is it made
        ' logarithmic. The grid count must match the one above.
        Put(g, "LOGARITHMIC", False, "ORIGIN", 1.0, "RANGE", 2.0, "LOGARITHMIC", True)
        Assert.Equal(grid, Count(g, Ink2))
    End Sub

    <Fact>
    Public Sub GridLookAndOrientation()
        Dim g = NewGraph()
        Dim back = Color.FromArgb(250, 240, 10)
        Put(g, "GRID PEN", Ink, "TRACE BACKGROUND", back)
        ' This counts how many pixels are exactly the background colour while APPEARANCE is left
        ' as the graph was built.
        Dim gradient = Count(g, back)
        Put(g, "APPEARANCE", WidgetControl.Appearance.Standard)
        ' Standard must add more than 10000 exact-background pixels. Until SHOW GRID is set, the
        ' grid pen draws nothing.
        Assert.True(Count(g, back) > gradient + 10000)
        Assert.Equal(0, Count(g, Ink))
        Put(g, "SHOW GRID", 1)
        Assert.True(Count(g, Ink) > 0)
        Assert.Equal(0, Count(g, ControlPaint.Light(Ink)))
        ' SHOW GRID 1 draws only in the pen itself. SHOW GRID 2 also draws in ControlPaint.Light
        ' of the pen.
        Put(g, "SHOW GRID", 2)
        Assert.True(Count(g, ControlPaint.Light(Ink)) > 0)

        ' Two points near the X and Y origin land in the corner the orientation puts it in.
        Put(g, "SHOW GRID", 0, "RANGE", 10.0, "CURRENT AXIS", 1, "RANGE", 10.0, "TRACE PEN", Ink2,
            "XDATA", New Single() {1, 2}, "YDATA", New Single() {1, 2})
        ' Both axes span 10 units, so points at 1 and 2 sit close to the origin. Their mean
        ' position is compared with the centre (200, 150).
        Dim corners As New List(Of String)
        For Each o As Integer In {0, 1, 2, 3}
            Put(g, "ORIENTATION", o)
            Assert.Equal(o, A(g, "ORIENTATION"))
            Dim at As PointF
            Count(g, Ink2, at)
            Dim vertical As String = "bottom ", horizontal As String = "right"
            If at.Y < 150 Then vertical = "top "
            If at.X < 200 Then horizontal = "left"
            corners.Add(vertical & horizontal)
        Next
        ' Orientations 0 to 3 place the origin bottom left, top right, bottom right and top left.
        Assert.Equal({"bottom left", "top right", "bottom right", "top left"}, corners)
    End Sub

    <Fact>
    Public Sub DisposingLeavesTheFormsInheritedFontUsable()
        Using f As New Form()
            f.Font = New Font(FontFamily.GenericSansSerif, 12)
            Dim g = NewGraph()
            f.Controls.Add(g)
            ' The graph drops its own font, so before Dispose it uses the form's font. The assert
            ' below checks that the form's font can still give a height.
            g.Font = Nothing
            g.Dispose()
            Assert.True(f.Font.GetHeight() > 0)
        End Using
    End Sub

    ' What the user's click or key calls.
    Private Shared Sub User(g As Control, m As String, e As EventArgs)
        ' OnMouseClick and OnKeyDown are protected, so invoking them by reflection stands in for
        ' input without a message loop.
        GetType(Control).GetMethod(m, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(g, {e})
    End Sub

    <Fact>
    Public Sub MarkersMoveToNearestPointByClickAndKeysAndLogEvents()
        Dim g = NewGraph()
        Put(g, "NAME", "XY1", "PEN", Ink, "RANGE", 10.0, "TRACE COUNT", 2, "CURRENT TRACE", 0,
            "XDATA", New Single() {1, 5, 9}, "YDATA", New Single() {0.5F, 0.5F, 0.5F})
        BareAxes(g)
        ' PEN is Ink and the axes are bare, so nothing shows until marker 1 is turned on. The
        ' marker is therefore drawn in that pen.
        Assert.Equal(0, Count(g, Ink))
        Put(g, "MARKER", 1, "MARKER1 X", 1.0, "MARKER1 Y", 0.5)
        Assert.Equal(New Object() {1, 1, 1.0, 0.5}, Read(g, "MARKER", "MARKER1 TRACE", "MARKER1 X", "MARKER1 Y"))
        ' Trace 3 does not exist while TRACE COUNT is 2.
        Assert.Equal(Errors.VALUE_OUT_OF_RANGE, Fails(g, "MARKER1 TRACE", 3))
        Assert.True(Count(g, Ink) > 0)

        ' Queuing lets SysQueuedEvent return each marker move. The Finally block turns queuing
        ' back off.
        WidgetManagement.SysQueueEvents = True
        Dim dropped = WidgetManagement.SysFlushQueuedEvents
        Try
            ' A click in the grid's middle moves marker 1 to the middle point.
            User(g, "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, 200, 150, 0))
            Assert.Equal(5.0, A(g, "MARKER1 X"))
            ' A queued event reads back as the widget's name followed by the event.
            Assert.Equal({"XY1", "MARKER1 MOVED"}, WidgetManagement.SysQueuedEvent())

            ' Keys act on marker 2: Right steps to the next point, Home goes back to the first,
            ' Space moves it on to the next trace (to the origin on one with no points), and after
            ' the last trace back to the first.
            Put(g, "TRACE COUNT", 3, "MARKER", 3, "MARKER2 TRACE", 1, "MARKER2 X", 1.0, "MARKER2 Y", 0.5)
            User(g, "OnKeyDown", New KeyEventArgs(Keys.Right))
            Assert.Equal(5.0, A(g, "MARKER2 X"))
            Assert.Equal({"XY1", "MARKER2 MOVED"}, WidgetManagement.SysQueuedEvent())
            User(g, "OnKeyDown", New KeyEventArgs(Keys.Home))
            Assert.Equal(1.0, A(g, "MARKER2 X"))
            User(g, "OnKeyDown", New KeyEventArgs(Keys.Space))
            Assert.Equal(2, A(g, "MARKER2 TRACE"))
            User(g, "OnKeyDown", New KeyEventArgs(Keys.Space))
            ' Trace 3 has no points, so the marker is placed at (0, 0). The next Space wraps it
            ' round to trace 1.
            Assert.Equal(New Object() {3, 0.0, 0.0}, Read(g, "MARKER2 TRACE", "MARKER2 X", "MARKER2 Y"))
            User(g, "OnKeyDown", New KeyEventArgs(Keys.Space))
            Assert.Equal(1, A(g, "MARKER2 TRACE"))

            ' Fewer traces take the current trace and the markers to the last one left.
            Put(g, "CURRENT TRACE", 3, "MARKER2 TRACE", 3, "TRACE COUNT", 2)
            ' Cutting the count from 3 to 2 clamps both the current trace and marker 2 to trace 2.
            ' Home then finds trace 2's first point at 1.0.
            Assert.Equal(New Object() {2, 2}, Read(g, "CURRENT TRACE", "MARKER2 TRACE"))
            User(g, "OnKeyDown", New KeyEventArgs(Keys.Home))
            Assert.Equal(1.0, A(g, "MARKER2 X"))
        Finally
            WidgetManagement.SysQueueEvents = False
        End Try
    End Sub
End Class
