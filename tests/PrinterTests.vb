''' <summary>
''' Tests the printer widget, a text box of lines, entirely through WidgetSharedLibrary.Attribute:
''' setting, appending, inserting and deleting lines, the capacity of rows plus hidden lines, the
''' current line and its highlight, scrolling, look, and a click choosing the current line.
''' NewPrinter calls Initialize before adding the widget to the form and sets 3 rows once the form
''' is shown. A sets one attribute, Txt reads every line joined by "|", LastError isolates the error
''' of one set, and Lit reads one line's colour. Line numbers given as attributes start at 1, while
''' Lit and the text box's own methods count from 0.
''' </summary>
Public Class PrinterTests
    ' A PRINTER of 3 rows in a shown plain Form (a form that is not a WidgetForm lays it out too).
    Private Shared Function NewPrinter(f As Form) As WPrinter.WPrinter
        Dim p As New WPrinter.WPrinter()
        p.Initialize()
        f.Controls.Add(p)
        f.Show()
        ' Three rows; the lines kept are these rows plus the hidden lines.
        A(p, "ROWS", 3)
        Return p
    End Function
    Private Shared Sub A(p As Object, n As String, v As Object)
        WidgetSharedLibrary.Attribute(p, n) = v
    End Sub
    Private Shared Function Txt(p As Object) As String
        ' SETSTRINGARRAY read back gives every line, so joining with "|" turns a, b into "a|b".
        Return String.Join("|", CType(WidgetSharedLibrary.Attribute(p, "SETSTRINGARRAY"), String()))
    End Function
    Private Shared Function LastError(p As Object, n As String, v As Object) As Errors
        WidgetManagement.Report_Error(Errors.ERR_NO_ERROR)
        A(p, n, v)
        Return WidgetManagement.GetLastError()
    End Function
    ' Whether the line shows in the highlight's white text.
    Private Shared Function Lit(p As WPrinter.WPrinter, line As Integer) As Boolean
        ' Selecting the line's first character moves the text box's selection; its colour is white
        ' only where the current line is highlighted.
        p.Select(p.GetFirstCharIndexFromLine(line), 1)
        Return p.SelectionColor = Color.White
    End Function

    <Fact>
    Public Sub WritesReplaceOrAppendAndDropTheOldestPastCapacity()
        Using f As New Form()
            Dim p = NewPrinter(f)
            A(p, "TEXT", New StringOrStringArray(New String() {"a", "b"}))
            Assert.Equal("a|b", Txt(p))
            A(p, "SETSTRING", "one")
            Assert.Equal("one", Txt(p))
            ' "HIDDEN LINES" with a space is read back under "HIDDENLINES".
            A(p, "HIDDEN LINES", 2)
            Assert.Equal(2, WidgetSharedLibrary.Attribute(p, "HIDDENLINES"))
            A(p, "APPENDSTRINGARRAY", New String() {"2", "3", "4", "5"})
            A(p, "APPENDSTRING", "6")
            ' Capacity is 3 rows plus 2 hidden, 5 lines: "one" followed by 2 to 6 makes 6, so the
            ' oldest, "one", is dropped.
            Assert.Equal("2|3|4|5|6", Txt(p))
            A(p, "SETSTRINGARRAY", New String() {"x", "y", "z"})
            Assert.Equal("x|y|z", Txt(p))
            ' A smaller capacity drops the oldest lines at once; a negative one is refused.
            A(p, "HIDDENLINES", 0)
            A(p, "APPENDSTRING", "w")
            ' With no hidden lines capacity falls to 3, so x, y, z and w drop x.
            Assert.Equal("y|z|w", Txt(p))
            ' A negative capacity is refused.
            Assert.Equal(Errors.ERR_INVALID_ARGUMENT, LastError(p, "HIDDENLINES", -1))
        End Using
    End Sub

    <Fact>
    Public Sub InsertDeleteAndCurrentTextWorkFromTheCurrentLine()
        Using f As New Form()
            Dim p = NewPrinter(f)
            A(p, "SETSTRINGARRAY", New String() {"a", "b", "c", "d"})
            A(p, "CURRENTLINE", 3)
            A(p, "INSERTSTRING", "i")
            A(p, "INSERTSTRINGARRAY", New String() {"j", "k"})
            Assert.Equal("a|b|i|j|k|c|d", Txt(p))
            ' After the inserts the current line is still "c", and the current string array runs
            ' from it to the end.
            Assert.Equal("c", WidgetSharedLibrary.Attribute(p, "CURRENTSTRING"))
            Assert.Equal(New String() {"c", "d"}, WidgetSharedLibrary.Attribute(p, "CURRENTSTRINGARRAY"))
            A(p, "CURRENTLINE", 4)
            A(p, "DELETELINES", 2)
            Assert.Equal("a|b|i|c|d", Txt(p))
            ' Asking for more lines than remain from the current line is refused.
            Assert.Equal(Errors.ERR_INVALID_ARGUMENT, LastError(p, "DELETELINES", 3))
            Assert.Equal(5, WidgetSharedLibrary.Attribute(p, "VALIDLINES"))
            ' VALIDLINES reads the line count; setting it above the count is refused, setting it
            ' below cuts lines off the end.
            Assert.Equal(Errors.ERR_INVALID_ARGUMENT, LastError(p, "VALIDLINES", 6))
            A(p, "VALIDLINES", 2)
            Assert.Equal("a|b", Txt(p))
        End Using
    End Sub

    <Fact>
    Public Sub HighlightFollowsTheCurrentLineAndSurvivesShorterText()
        Using f As New Form()
            Dim p = NewPrinter(f)
            A(p, "SETSTRINGARRAY", New String() {"a", "b", "c", "d"})
            A(p, "HIGHLIGHTCURRENT", True)
            A(p, "CURRENTLINE", 4)
            Assert.True(Lit(p, 3))
            ' There are only 4 lines.
            Assert.Equal(Errors.ERR_INVALID_ARGUMENT, LastError(p, "CURRENTLINE", 5))
            ' Fewer lines than the current line, by new text or by truncation.
            A(p, "SETSTRINGARRAY", New String() {"x", "y", "z"})
            ' New text shorter than the current line, 4, moves the current line to 1.
            Assert.Equal(1, p.CurrentLine)
            Assert.True(Lit(p, 0))
            A(p, "CURRENTLINE", 3)
            A(p, "VALIDLINES", 2)
            Assert.Equal(2, p.CurrentLine)
            Assert.True(Lit(p, 1))
            Assert.False(Lit(p, 0))
            A(p, "SETSTRING", "")
            ' Empty text leaves no current line, 0.
            Assert.Equal(0, p.CurrentLine)
            A(p, "APPENDSTRING", "still works")
            Assert.Equal("still works", Txt(p))
            ' Appending leaves no current line, so there is nothing to delete from.
            Assert.Equal(Errors.ERR_INVALID_ARGUMENT, LastError(p, "DELETELINES", 1))
            Assert.Equal("still works", Txt(p))
        End Using
    End Sub

    <Fact>
    Public Sub TopLineScrollsTheViewAndLineWrapWraps()
        Using f As New Form()
            Dim p = NewPrinter(f)
            Dim lines(19) As String
            For i = 1 To 20
                lines(i - 1) = "L" & i
            Next
            A(p, "SETSTRINGARRAY", lines)
            A(p, "TOPLINE", 12)
            ' The view may stop short of the asked top line, so any of 9 to 12 is accepted.
            Assert.InRange(CInt(WidgetSharedLibrary.Attribute(p, "TOPLINE")), 9, 12)
            A(p, "TOPLINE", 5)
            Assert.Equal(5, WidgetSharedLibrary.Attribute(p, "TOPLINE"))
            ' There are only 20 lines.
            Assert.Equal(Errors.ERR_INVALID_ARGUMENT, LastError(p, "TOPLINE", 21))
            A(p, "LINEWRAP", True)
            Assert.True(p.WordWrap)
        End Using
    End Sub

    <Fact>
    Public Sub PenBackgroundFontRowsAndColumnsSetTheLook()
        Using f As New Form()
            Dim p = NewPrinter(f)
            A(p, "PEN", Color.Red)
            A(p, "BACKGROUND", Color.Yellow)
            Assert.Equal(Color.Red, p.ForeColor)
            Assert.Equal(Color.Yellow, p.BackColor)
            A(p, "FONTS", "10 BY 20")
            ' "10 BY 20" is read back under FONTSIZE and gives a 20-point font.
            Assert.Equal("10 BY 20", WidgetSharedLibrary.Attribute(p, "FONTSIZE"))
            Assert.Equal(20, CInt(p.Font.Size))
            A(p, "ROWS", 5)
            A(p, "COLUMNS", 30)
            Assert.Equal(5, WidgetSharedLibrary.Attribute(p, "ROWS"))
            Assert.Equal(30, WidgetSharedLibrary.Attribute(p, "COLUMNS"))
            ' Only lower bounds are checked against 5 rows of 20 and 30 columns of 8.
            Assert.True(p.Height > 6 * 20 AndAlso p.Width > 30 * 8)
        End Using
    End Sub

    <Fact>
    Public Sub AClickMakesTheClickedLineCurrent()
        Using f As New Form()
            Dim p = NewPrinter(f)
            A(p, "SETSTRINGARRAY", New String() {"a", "b", "c"})
            ' Two pixels below the top of the second line, index 1.
            Dim y = p.GetPositionFromCharIndex(p.GetFirstCharIndexFromLine(1)).Y + 2
            Dim ea As New MouseEventArgs(MouseButtons.Left, 1, 5, y, 0)
            Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
            GetType(Control).GetMethod("OnMouseDown", flags).Invoke(p, {ea})
            GetType(Control).GetMethod("OnMouseUp", flags).Invoke(p, {ea})
            ' Down, up and click are all raised, as a real click gives them.
            GetType(Control).GetMethod("OnClick", flags).Invoke(p, {EventArgs.Empty})
            Assert.Equal(2, p.CurrentLine)
        End Using
    End Sub
End Class
