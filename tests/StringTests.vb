''' <summary>
''' Tests the string widget through its attribute interface, with shared helpers for driving it.
''' Shown puts a widget, named W1, on a shown form. Press and Type feed it keystroke messages.
''' Events drains the global event queue, and Fails clears and then returns the global last error.
''' That error and the event queue live in WidgetManagement rather than in the widget. For that
''' reason Fails resets the error before each set, and a test calls Events once to discard events
''' queued earlier.
''' </summary>
Public Class StringTests
    ' A widget as a child of a shown form, named and initialized as its caller does.
    Friend Shared Function Shown(Of T As Control)(f As Form, w As T) As T
        w.Name = "W1"
        WidgetManagement.InitializeWidget(CType(w, Object))
        ' The widget is added before the form is shown, so it is created along with the form's
        ' window; DoEvents then runs the messages that showing queues.
        f.Controls.Add(w) : f.Show() : Application.DoEvents()
        Return w
    End Function

    ' A user's keys: WM_KEYDOWN, WM_CHAR (none when ch is 0), WM_KEYUP to the control's window procedure.
    Friend Shared Sub Press(c As Control, k As Integer, Optional ch As Integer = 0)
        ' WndProc is protected, so it is reached by reflection; each message goes straight to the
        ' control instead of through the message queue, and it is handled before Invoke returns.
        Dim wp = GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance)
        For Each m In {&H100, &H102, &H101}
            If m = &H102 Then
                ' WM_CHAR carries the character code, while key down and key up carry the key
                ' code.
                If ch <> 0 Then wp.Invoke(c, New Object() {Message.Create(c.Handle, m, New IntPtr(ch), IntPtr.Zero)})
            Else
                wp.Invoke(c, New Object() {Message.Create(c.Handle, m, New IntPtr(k), IntPtr.Zero)})
            End If
        Next
    End Sub

    Friend Shared Sub Type(c As Control, text As String)
        For Each ch In text
            ' Upper-casing makes a letter's key code match its virtual-key code; for example, 'a'
            ' gives key 65 and character 97.
            Dim k As Integer = AscW(Char.ToUpper(ch))
            If ch = vbCr Then k = 13
            Press(c, k, AscW(ch))
        Next
    End Sub

    ' The events queued since the last call, as "widget:EVENT,...".
    Friend Shared Function Events() As String
        Dim all As New List(Of String)
        ' The count is read once before the loop, and each SysQueuedEvent call takes the next
        ' event, so one call to Events also empties the queue.
        For i = 1 To CInt(WidgetManagement.SysQueuedEvents)
            all.Add(String.Join(":", WidgetManagement.SysQueuedEvent()))
        Next
        Return String.Join(",", all)
    End Function

    Friend Shared Function Fails(w As IBPlusBase, name As String, value As Object) As Errors
        ' The last error is global, so it is cleared first; otherwise an error left from an
        ' earlier step would be returned for a set that succeeded.
        WidgetManagement.Report_Error(Errors.ERR_NO_ERROR)
        w.Attribute(name) = value
        Return WidgetManagement.GetLastError()
    End Function

    ' The generic attributes by name read back what was set.
    Friend Shared Sub GenericAttributesReadBack(w As IBPlusBase)
        ' The second number of the font spec becomes the font size: "8 BY 16" reads back unchanged
        ' through FontSize and gives a 16-point Font.
        w.Attribute("FONTS") = "8 BY 16"
        Assert.Equal({"8 BY 16", 16.0F}, {w.Attribute("FontSize"), CType(w.Attribute("Font"), Font).Size})
        Dim names As String() = {"Font", "Background", "Pen", "Border", "X", "Y", "Width", "Height", "Rows", "Columns",
                "Visible", "UserData", "HelpFile", "HelpTopic"}
        ' Border is set to the opposite of its current value so the read-back shows a real change;
        ' each value is paired by index with the name above.
        Dim values As Object() = {New Font(FontFamily.GenericSansSerif, 10), Color.Yellow, Color.Blue, Not CBool(w.Attribute("Border")),
                7, 9, 150, 90, 3, 12, False, "u", "h.hlp", "t"}
        For i = 0 To names.Length - 1
            w.Attribute(names(i)) = values(i)
            ' Reading by the upper-cased name checks that attribute names match regardless of
            ' case.
            Assert.Equal(values(i), w.Attribute(names(i).ToUpper()))
        Next
    End Sub

    <Fact>
    Public Sub GenericAttributes()
        Using f As New Form()
            Dim s = Shown(f, New WString.WString())
            s.Attribute("Multiline") = True ' Mono holds a one-line box at its font's height
            GenericAttributesReadBack(s)
        End Using
    End Sub

    <Fact>
    Public Sub ValueAsTextOrLines()
        Using f As New Form()
            Dim s = Shown(f, New WString.WString())
            s.Attribute("Value") = New StringOrStringArray("hello")
            ' Value takes a StringOrStringArray; a single string reads back as the whole text
            ' through S_TEXT.
            Assert.Equal("hello", s.Attribute("S_TEXT"))
            s.Attribute("Multiline") = True
            s.Attribute("A_TEXT") = {"one", "two", "three"}
            Assert.Equal({"one", "two", "three"}, s.Attribute("A_TEXT"))
            ' Lines counts the lines the array gave.
            Assert.Equal(3, s.Attribute("Lines"))
            s.Attribute("Multiline") = False ' one line keeps the last of the lines given
            s.Attribute("A_TEXT") = {"x", "y"}
            Assert.Equal("y", s.Attribute("S_TEXT"))
            ' An empty array leaves the one-line box empty rather than failing.
            s.Attribute("A_TEXT") = New String() {}
            Assert.Equal("", s.Attribute("S_TEXT"))
        End Using
    End Sub

    <Fact>
    Public Sub InputRules()
        Using f As New Form()
            Dim s = Shown(f, New WString.WString())
            s.Attribute("MaximumLength") = 3
            ' 70000 is rejected with STRING_VALUE_ERROR, and, as checked below, the limit stays at
            ' 3.
            Assert.Equal(Errors.STRING_VALUE_ERROR, Fails(s, "MaximumLength", 70000))
            s.Attribute("ConvertCase") = "UPSHIFT"
            ' Typed keys obey both rules: "abcd" is upper-cased and cut off at the fourth key,
            ' giving "ABC".
            Type(s, "abcd")
            Assert.Equal({"ABC", 3}, {s.Text, s.Attribute("MaximumLength")})
            ' Only the keyword spelling is accepted, so "upper" fails.
            Assert.Equal(Errors.STRING_VALUE_ERROR, Fails(s, "ConvertCase", "upper"))
            s.Attribute("PasswordCharacter") = "*"
            Assert.Equal("*"c, s.PasswordChar)
            ' A password character must be a single character; an empty string clears it to
            ' Chr(0).
            Assert.Equal(Errors.STRING_VALUE_ERROR, Fails(s, "PasswordCharacter", "**"))
            s.Attribute("PasswordCharacter") = ""
            Assert.Equal(Chr(0), s.PasswordChar)
        End Using
    End Sub

    <Fact>
    Public Sub EditingByLineAndSelection()
        Using f As New Form()
            Dim s = Shown(f, New WString.WString())
            s.Attribute("Multiline") = True
            s.Attribute("A_TEXT") = {"one two", "three"}
            s.Attribute("LineNumber") = 1
            Assert.Equal({"three", 5}, {s.Attribute("Line"), s.Attribute("LineLength")})
            s.Attribute("CursorPosition") = 2
            Assert.Equal({1, 2}, {s.Attribute("LineNumber"), s.Attribute("CursorPosition")})
            ' 9 is past the 5 characters of the current line, and 2 is past the last line index,
            ' so both sets fail.
            Assert.Equal(Errors.STRING_VALUE_ERROR, Fails(s, "CursorPosition", 9))
            Assert.Equal(Errors.STRING_VALUE_ERROR, Fails(s, "LineNumber", 2))
            ' Search selects the match; a text that is not present fails with STRING_TOO_LONG.
            s.Attribute("Search") = "two"
            Assert.Equal({"two", 3}, {s.Attribute("Selection"), s.Attribute("SelectionLength")})
            Assert.Equal(Errors.STRING_TOO_LONG, Fails(s, "Search", "four"))
            ' Traced: cutting "two" leaves "one ", and pasting at 0 gives "twoone " with the
            ' cursor at 3. A length of 3 then selects "one", which is copied and replaced by "_"
            ' to give "two_ ". Searching "th" selects it in "three", deleting leaves "ree", and
            ' pasting the copied "one" gives "oneree".
            s.Attribute("CutSelection") = True
            s.Attribute("CursorPosition") = 0
            s.Attribute("Paste") = True
            s.Attribute("SelectionLength") = 3
            s.Attribute("CopySelection") = True
            s.Attribute("Selection") = "_"
            s.Attribute("Search") = "th"
            s.Attribute("DeleteSelection") = True
            s.Attribute("Paste") = True
            Assert.Equal({"two_ ", "oneree"}, s.Attribute("A_TEXT"))
        End Using
    End Sub

    <Fact>
    Public Sub ScrollsByCharactersAndLines()
        Using f As New Form()
            Dim s = Shown(f, New WString.WString())
            s.Attribute("Multiline") = True
            Dim lines(29) As String
            For i = 0 To 29
                ' Thirty lines of 61 or more characters in an 80 by 60 box overflow both ways, so
                ' the view can scroll in both directions.
                lines(i) = i & New String("x"c, 60)
            Next
            s.Attribute("A_TEXT") = lines
            s.Size = New Size(80, 60)
            Dim before = s.GetPositionFromCharIndex(0)
            s.Attribute("VerticalScroll") = 5
            s.Attribute("HorizontalScroll") = 20
            Assert.Equal({5, 20}, {s.Attribute("LineNumber"), s.Attribute("CursorPosition")})
            Assert.NotEqual(before.X, s.GetPositionFromCharIndex(0).X)
            Assert.NotEqual(before.Y, s.GetPositionFromCharIndex(0).Y)
            s.Attribute("VerticalScroll") = -3
            Assert.Equal({2, 0}, {s.Attribute("LineNumber"), s.Attribute("CursorPosition")})
        End Using
    End Sub

    <Fact>
    Public Sub WritesAndReadsFiles()
        Using f As New Form()
            Dim s = Shown(f, New WString.WString()), path = IO.Path.GetTempFileName()
            s.Attribute("S_TEXT") = "abc"
            s.Attribute("Writefile") = path
            ' ReadFile inserts the file's "abc" at position 1 of "abc", giving "a" + "abc" + "bc".
            s.Attribute("CursorPosition") = 1
            s.Attribute("ReadFile") = path ' at the cursor
            Assert.Equal("aabcbc", s.Text)
            IO.File.Delete(path)
            ' Reading the deleted file fails, and so does writing under a path whose parent is a
            ' file.
            Assert.Equal(Errors.W_BAD_FILENAME, Fails(s, "ReadFile", path))
            Assert.Equal(Errors.W_BAD_FILENAME, Fails(s, "Writefile", IO.Path.Combine(path, "x")))
        End Using
    End Sub

    <Fact>
    Public Sub KeystrokeReturnAndDoneEvents()
        Using f As New Form()
            ' The button gives focus somewhere to go, since DONE is checked after focus leaves the
            ' widget.
            Dim s = Shown(f, New WString.WString()), b As New Button()
            f.Controls.Add(b)
            CType(s, Control).Focus()
            WidgetManagement.SysQueueEvents = True
            ' Called only to drain events already queued, such as those from showing and focusing.
            Events()
            Type(s, "a" & vbCr)
            b.Focus() : Application.DoEvents()
            ' Typing "a" then Enter gives one KEYSTROKE and one RETURN, and moving focus to the
            ' button gives DONE, all under the name Shown assigns.
            Assert.Equal("W1:KEYSTROKE,W1:RETURN,W1:DONE", Events())
            WidgetManagement.SysQueueEvents = False
        End Using
    End Sub
End Class
