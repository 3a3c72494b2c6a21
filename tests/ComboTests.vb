''' <summary>
''' Tests of the WCombo widget, mostly driven through its Attribute property, whose names match
''' without regard to case ("Items" is set and "ITEMS" is read). They check selection limits, the
''' drop-down style chosen by Editable and DropDownButton, the COMBOBOXINFO layout, how list items
''' are drawn, the pen-number converter and the events queued by WidgetManagement. Helpers from
''' StringTests and PanelTests supply the shown control, the error code of a refused set and the
''' queued events.
''' </summary>
Public Class ComboTests
    Private Shared Function NewCombo(f As Form) As WCombo.WCombo
        Dim c = StringTests.Shown(f, New WCombo.WCombo())
        c.Attribute("Items") = {"red", "green", "blue"}
        Return c
    End Function

    <Fact>
    Public Sub ItemsTextAndSelection()
        Using f As New Form()
            Dim c = NewCombo(f)
            Assert.Equal({"red", "green", "blue"}, c.Attribute("ITEMS"))
            c.Attribute("Selection") = 1
            Assert.Equal("green", c.Attribute("Text"))
            ' Index 3 is past the three items, so the set is refused with INVALID_SELECTION and
            ' the selection stays at 1.
            Assert.Equal(Errors.INVALID_SELECTION, StringTests.Fails(c, "Selection", 3))
            Assert.Equal(1, c.Attribute("Selection"))
            c.Attribute("Selection") = -1
            ' -1 clears the selection and empties Text.
            Assert.Equal({-1, ""}, {c.Attribute("Selection"), c.Attribute("Text")})
            c.Attribute("Editable") = True
            ' Free text such as "teal", which is not an item, is set only after Editable.
            c.Attribute("Text") = "teal"
            Assert.Equal("teal", c.Attribute("Text"))
        End Using
    End Sub

    <Fact>
    Public Sub EditableDropDownButtonAndList()
        Using f As New Form()
            Dim c = NewCombo(f)
            c.Attribute("Editable") = True
            Assert.Equal(ComboBoxStyle.DropDown, c.DropDownStyle)
            c.Attribute("DropDownButton") = False
            Assert.Equal({ComboBoxStyle.Simple, False}, {c.DropDownStyle, c.Attribute("DropDownButton")})
            c.Attribute("Editable") = False
            c.Attribute("DropDownButton") = True
            ' Editable with a button gives DropDown, editable without one gives Simple, and not
            ' editable with a button gives DropDownList.
            Assert.Equal({ComboBoxStyle.DropDownList, True}, {c.DropDownStyle, c.Attribute("DropDownButton")})
            c.Attribute("Rows") = 2
            Assert.Equal(2, c.Attribute("Rows"))
            c.Attribute("ShowList") = True
            Assert.True(c.DroppedDown)
            ' The list is opened with GetComboBoxInfo, whose COMBOBOXINFO has a DWORD stateButton.
            Assert.Equal(40, CInt(Runtime.InteropServices.Marshal.OffsetOf(GetType(WCombo.WCombo.ComboBoxInfo), "hwndCombo")))
            Assert.Equal(40 + 3 * IntPtr.Size, Runtime.InteropServices.Marshal.SizeOf(GetType(WCombo.WCombo.ComboBoxInfo)))
            c.Attribute("ShowList") = False
            Assert.False(c.DroppedDown)
            ' The list draws its items in ListPen on ListBackground.
            c.Attribute("ListBackground") = Color.Yellow
            c.Attribute("ListPen") = Color.Blue
            Using bmp As New Bitmap(100, 20), g = Graphics.FromImage(bmp)
                ' OnDrawItem is called through reflection as the combo box calls it for each item.
                ' Pixel (90, 2) lies right of the short item text, so it shows the background.
                Dim draw = GetType(ComboBox).GetMethod("OnDrawItem", BindingFlags.NonPublic Or BindingFlags.Instance)
                draw.Invoke(c, New Object() {New DrawItemEventArgs(g, c.Font, New Rectangle(0, 0, 100, 20), 0, DrawItemState.None)})
                Assert.Equal(Color.Yellow.ToArgb(), bmp.GetPixel(90, 2).ToArgb())
                ' A selected item that also has the focus keeps the selection colours.
                Dim selected As New DrawItemEventArgs(g, c.Font, New Rectangle(0, 0, 100, 20), 0, DrawItemState.Selected Or DrawItemState.Focus)
                draw.Invoke(c, New Object() {selected})
                ' For a selected, focused item the expected colour is the event's own BackColor,
                ' not ListBackground.
                Assert.Equal(selected.BackColor.ToArgb(), bmp.GetPixel(90, 2).ToArgb())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DropDownButtonInsideAPanel()
        Using f As New Form()
            Dim c As New WCombo.WCombo()
            PanelTests.NewPanel(f).Controls.Add(c)
            c.Attribute("DropDownButton") = False
            ' Inside a panel, turning the button off and on again must still give DropDownList for
            ' a non-editable combo.
            c.Attribute("DropDownButton") = True
            Assert.Equal(ComboBoxStyle.DropDownList, c.DropDownStyle)
        End Using
    End Sub

    <Fact>
    Public Sub PropertyGridShowsAndTakesPenNumbers()
        Using f As New Form()
            Dim c = NewCombo(f), pen = TypeDescriptor.GetProperties(c)("ListPen")
            pen.SetValue(c, pen.Converter.ConvertFromString("2"))
            ' Pen numbers convert both ways: "2" gives pure red (255, 0, 0), and Color.Red gives
            ' back "2".
            Assert.Equal({Color.FromArgb(255, 0, 0), "2"}, {c.ListPen, pen.Converter.ConvertToString(Color.Red)})
        End Using
    End Sub

    <Fact>
    Public Sub KeystrokeReturnAndSelectionEvents()
        Using f As New Form()
            Dim c = NewCombo(f)
            c.Attribute("Editable") = True
            CType(c, Control).Focus()
            WidgetManagement.SysQueueEvents = True
            ' The queue is read once before typing, so only the typing's events are compared.
            StringTests.Events()
            StringTests.Type(c, "x" & vbCr)
            Assert.Equal("W1:KEYSTROKE,W1:KEYSTROKE,W1:RETURN", StringTests.Events())
            c.Attribute("Selection") = 0 ' the program's own choice is not reported
            StringTests.Press(c, Keys.Down)
            ' Down moves the selection from 0 to 1 and queues a single SELECTION, because the
            ' program's earlier set of 0 queued nothing.
            Assert.Equal({1, "W1:SELECTION"}, {c.Attribute("Selection"), StringTests.Events()})
            WidgetManagement.SysQueueEvents = False
        End Using
    End Sub
End Class
