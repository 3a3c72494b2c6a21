''' <summary>
''' Tests the panel widget: scaling of child widgets under SizeControl, the background bitmap
''' attribute, scroll extents set in units with range checks, and the RESIZED and REPAINT events.
''' NewPanel and Reports are Friend and shared so PushButtonTests reuses them. Reports clears the
''' last error, sets one attribute and asserts the error that set left, so each check sees only its
''' own error.
''' </summary>
Public Class PanelTests
    ' A child panel on a shown form.
    Friend Shared Function NewPanel(f As Form) As WPanel.WPanel
        Dim p As New WPanel.WPanel() With {.Name = "Panel1", .Bounds = New Rectangle(0, 0, 100, 100)}
        f.Controls.Add(p) : f.Show()
        Return p
    End Function

    Friend Shared Sub Reports(e As Errors, w As IBPlusBase, name As String, value As Object)
        WidgetManagement.Report_Error(Errors.ERR_NO_ERROR)
        w.Attribute(name) = value
        Assert.Equal(e, WidgetManagement.GetLastError())
    End Sub

    <Fact>
    Public Sub HoldsChildWidgetsAndResizeChildrenScalesThem()
        Using f As New Form()
            Dim p = NewPanel(f), b As New WPushButton.WPushButton()
            ' AddToParent does not attach the button here, so the test adds it to the panel's
            ' controls itself.
            Assert.Equal(Errors.ERR_BPLUS_NOTIMPLEMENTED, b.AddToParent(p)) ' the caller attaches it
            p.Controls.Add(b)
            b.Bounds = New Rectangle(20, 10, 40, 30)
            p.Attribute("SizeControl") = WPanel.WPanel.PanelSizeControlEnum.ResizeChildren
            ' Width goes from 100 to 200, a factor of 2, so under ResizeChildren the button's x
            ' goes 20 to 40 and its width 40 to 80, while y and height stay as the height is
            ' unchanged.
            p.Attribute("Width") = 200
            Assert.Equal(New Rectangle(40, 10, 80, 30), b.Bounds)
            p.Attribute("SizeControl") = WPanel.WPanel.PanelSizeControlEnum.None
            ' With SizeControl at None, doubling the height leaves the button as it was.
            p.Attribute("Height") = 200
            Assert.Equal(New Rectangle(40, 10, 80, 30), b.Bounds)
        End Using
    End Sub

    <Fact>
    Public Sub BackgroundBitmapLoadsAFileAndReportsAMissingOne()
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "wpanel_bg.bmp")
        ' An 8 by 8 bitmap written to a temporary file gives the panel a real file to load.
        Using bmp As New Bitmap(8, 8) : bmp.Save(file) : End Using
        Using f As New Form()
            Dim p = NewPanel(f)
            p.Attribute("BackgroundBitmap") = file
            Assert.NotNull(p.BackgroundImage)
            Reports(Errors.BPW_FILE_NOT_FOUND, p, "BackgroundBitmap", file & ".none")
            ' The failed load keeps the earlier file name.
            Assert.Equal(file, p.Attribute("BackgroundBitmap"))
        End Using
    End Sub

    <Fact>
    Public Sub ScrollsInUnitsAndRejectsValuesOutOfRange()
        Using f As New Form()
            Dim p = NewPanel(f)
            p.Attribute("SizeControl") = WPanel.WPanel.PanelSizeControlEnum.Scrollable
            p.Attribute("ScrollWidthUnits") = 10 : p.Attribute("ScrollHeightUnits") = 4
            p.Attribute("ScrollWidth") = 99 : p.Attribute("ScrollHeight") = 49
            ' The extent is (size + 1) times the unit: (99 + 1) × 10 = 1000 wide and (49 + 1) × 4
            ' = 200 high.
            Assert.Equal(New Size(1000, 200), p.AutoScrollMinSize)
            p.Attribute("ScrollXOrigin") = -40 : p.Attribute("ScrollYOrigin") = -10
            ' Origins are in units too: -40 × 10 = -400 and -10 × 4 = -40.
            Assert.Equal(New Point(-400, -40), p.AutoScrollPosition)
            ' An origin above 0, a unit of 0 and a width of 4000 are each refused.
            Reports(Errors.BPW_OUT_OF_RANGE, p, "ScrollXOrigin", 1)
            Reports(Errors.BPW_OUT_OF_RANGE, p, "ScrollWidthUnits", 0)
            Reports(Errors.BPW_OUT_OF_RANGE, p, "ScrollWidth", 4000)
            ' The refused sets left both origins where they were.
            Assert.Equal(-40, p.Attribute("ScrollXOrigin"))
            Assert.Equal(-10, p.Attribute("ScrollYOrigin"))
        End Using
    End Sub

    <Fact>
    Public Sub LogsResizedAndRepaint()
        Using f As New Form()
            ' Reading SysFlushQueuedEvents discards events queued earlier, so the checks below see
            ' only this test's.
            Dim p = NewPanel(f), n = WidgetManagement.SysFlushQueuedEvents
            WidgetManagement.SysQueueEvents = True
            p.Attribute("Width") = 150
            Assert.Equal({"Panel1", "RESIZED"}, WidgetManagement.SysQueuedEvent())
            n = WidgetManagement.SysFlushQueuedEvents
            p.Refresh()
            ' Queueing is switched off before the check; the REPAINT was already queued during
            ' Refresh.
            WidgetManagement.SysQueueEvents = False
            Assert.Equal({"Panel1", "REPAINT"}, WidgetManagement.SysQueuedEvent())
        End Using
    End Sub
End Class
