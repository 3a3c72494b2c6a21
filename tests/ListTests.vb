''' <summary>
''' Tests the list widget's selection attributes in single and multi-select modes, its item count
''' and top-item scrolling, and that only a user's click, not the program's own choice, logs a
''' SELECTION event. NewList places the widget with StringTests.Shown and fills four items, and the
''' tests read errors and queued events through StringTests.Fails and StringTests.Events.
''' </summary>
Public Class ListTests
    Private Shared Function NewList(f As Form) As WList.WList
        Dim l = StringTests.Shown(f, New WList.WList())
        l.Attribute("Items") = {"a", "b", "c", "d"}
        Return l
    End Function

    <Fact>
    Public Sub SelectionIsAnIndexOrOneFlagPerItemAndTopItem()
        Using f As New Form()
            Dim l = NewList(f)
            Assert.Equal({"a", "b", "c", "d"}, l.Attribute("ITEMS"))
            Assert.Equal(4, l.Attribute("ItemCount"))
            ' Selection set as a single index: 2 picks "c".
            l.Attribute("Selection") = New IntegerOrIntegerArray With {.n = 2}
            Assert.Equal("c", l.Text)
            Assert.Equal(2, l.Attribute("SelectedItem"))
            ' One flag per item is refused while the list takes a single selection.
            Assert.Equal(Errors.IMPROPER_ATTRIBUTE_USE, StringTests.Fails(l, "SelectedItems", New Integer() {1}))
            l.Attribute("MultiSelect") = True
            ' Once MultiSelect is on, SelectedItems takes one flag per item: 0,1,0,1 selects
            ' indices 1 and 3.
            l.Attribute("SelectedItems") = New Integer() {0, 1, 0, 1}
            Dim selected(l.SelectedIndices.Count - 1) As Integer
            l.SelectedIndices.CopyTo(selected, 0)
            Assert.Equal({1, 3}, selected)
            Assert.Equal({0, 1, 0, 1}, CType(l.Attribute("Selection"), IntegerOrIntegerArray).a)
            Assert.Equal({0, 1, 0, 1}, l.Attribute("SelectedItems"))
            ' With MultiSelect on, the single-index SelectedItem is refused instead.
            Assert.Equal(Errors.IMPROPER_ATTRIBUTE_USE, StringTests.Fails(l, "SelectedItem", 0))
            Dim items(29) As String
            For i = 0 To 29
                items(i) = CStr(i)
            Next
            l.Attribute("Items") = items
            ' Thirty items in four rows leave room to scroll item 10 to the top; 30 is past the
            ' last index, 29.
            l.Attribute("Rows") = 4
            l.Attribute("TopItem") = 10
            Assert.Equal(10, l.Attribute("TopItem"))
            Assert.Equal(Errors.INDEX_OUT_OF_RANGE, StringTests.Fails(l, "TopItem", 30))
        End Using
    End Sub

    <Fact>
    Public Sub AUsersSelectionLogsSelection()
        Using f As New Form()
            Dim l = NewList(f)
            WidgetManagement.SysQueueEvents = True
            ' Reading the events first empties any left from earlier, so the later check sees only
            ' this test's.
            StringTests.Events()
            l.Attribute("SelectedItem") = 3 ' the program's own choice is not reported
            Dim r = l.GetItemRectangle(1), wp = GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance)
            ' The point is packed as a mouse message's lParam: y in the high 16 bits, x in the
            ' low, here 5 right of and 2 below item 1's top-left corner.
            Dim at = New IntPtr((r.Top + 2) << 16 Or (r.Left + 5))
            ' &H201 and &H202 are the Windows left-button down and up messages; wParam 1 marks the
            ' left button held.
            wp.Invoke(l, New Object() {Message.Create(l.Handle, &H201, New IntPtr(1), at)})
            wp.Invoke(l, New Object() {Message.Create(l.Handle, &H202, IntPtr.Zero, at)})
            Assert.Equal(1, l.Attribute("SelectedItem"))
            Assert.Equal("W1:SELECTION", StringTests.Events())
            ' Queueing is switched back off so it is not left on after this test.
            WidgetManagement.SysQueueEvents = False
        End Using
    End Sub
End Class
