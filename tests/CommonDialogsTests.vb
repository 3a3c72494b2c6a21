''' <summary>
''' Tests of the DString, DList and DCombo dialog bodies, each run inside a WidgetDialog in the
''' interpreter's order. A test sets attributes on the body and calls Run. Run's Shown handler
''' records what is on screen into the instance fields and then presses a button or closes the
''' dialog. The test then checks the button index from GetSelectedButton and the body's attributes.
''' xUnit makes a new instance for each test, so the fields start at their defaults every time.
''' </summary>
Public Class CommonDialogsTests
    ' The interpreter's flow: a WidgetDialog holding the body, attributes by name, FinalizeLayout,
    ' ShowDialog. userAct handles Shown, once the dialog is on screen, and plays the user (it must
    ' close it); what it sees is kept in the fields below.
    Private Shared Function Run(dlg As WidgetDialog, body As IDialog, userAct As EventHandler) As Short
        ' The handler is attached before ShowDialog because ShowDialog blocks until the dialog
        ' closes; the handler must end it, or the test hangs.
        body.FinalizeLayout()
        AddHandler dlg.Shown, userAct
        dlg.ShowDialog()
        ' The index of the pressed button, or -1 when the dialog was closed without one.
        Return dlg.GetSelectedButton()
    End Function

    Private Shared Function NewDialog(body As Control) As WidgetDialog
        Dim dlg As New WidgetDialog()
        dlg.AddDDialogControl(body)
        Return dlg
    End Function

    ''' <summary>
    ''' Depth-first search in Controls order, returning the first match at any depth. A text of
    ''' Nothing matches any text, and Nothing is returned when there is no match.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(c As Control, Optional text As String = Nothing) As T
        For Each child As Control In c.Controls
            If TypeOf child Is T AndAlso (text Is Nothing OrElse child.Text = text) Then Return child
            Dim inner = Find(Of T)(child, text)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    Private m_where As Point, m_visible As Boolean, m_size As Size, m_promptCentre As Integer
    Private m_stillShown As Boolean, m_inside As Integer

    <Fact>
    Public Sub StringDialogReturnsPressedButtonAndTypedText()
        Dim body As New CommonDialogs.DString()
        Dim dlg = NewDialog(body)
        body.Attribute("PromptString") = "Your name?"
        body.Attribute("DialogButtons") = body.DefaultButtons
        body.Attribute("DefaultButton") = 0
        body.Attribute("Title") = "Name"
        body.Attribute("X") = 40
        body.Attribute("Y") = 30
        body.Attribute("FONTS") = "8 BY 16"
        body.Attribute("Closeable") = False
        Dim pressed = Run(dlg, body, AddressOf TypeAnn)
        ' TypeAnn presses AcceptButton, which DefaultButton 0 makes button 0.
        Assert.Equal(0, pressed)
        Assert.Equal("Ann", body.Attribute("S_TEXT"))
        Assert.True(m_visible)
        Assert.Equal(New Point(40, 30), m_where)
        Assert.Equal("Name", dlg.Text)
        ' The "8 BY 16" font gives the dialog a 16-point font, and the attribute reads back
        ' unchanged.
        Assert.Equal(16.0F, dlg.Font.Size)
        Assert.Equal("8 BY 16", body.Attribute("FONTS"))
        Assert.False(body.Attribute("Closeable"))
    End Sub

    Private Sub TypeAnn(sender As Object, e As EventArgs)
        Dim dlg As WidgetDialog = sender
        m_where = dlg.Location
        ' Visibility is checked in Shown, while the dialog is actually displayed.
        m_visible = Find(Of Label)(dlg, "Your name?").Visible AndAlso Find(Of TextBox)(dlg).Visible
        Find(Of TextBox)(dlg).Text = "Ann"
        CType(dlg.AcceptButton, Button).PerformClick()
    End Sub

    <Fact>
    Public Sub ListDialogReturnsPressedButtonAndSelection()
        Dim body As New CommonDialogs.DList()
        Dim dlg = NewDialog(body)
        body.Attribute("PromptString") = "Pick"
        body.Attribute("Items") = New String() {"one", "two", "three"}
        body.Attribute("MultiSelect") = True
        body.Attribute("DialogButtons") = New String() {"Take", "Skip", "Help"}
        body.Attribute("DefaultButton") = 2
        body.Attribute("Justification") = DialogJustification.Left
        body.Attribute("Width") = 300
        body.Attribute("Height") = 260
        Dim pressed = Run(dlg, body, AddressOf PickFirstAndLast)
        Assert.Equal(1, pressed)
        ' SELECTEDITEMS holds one flag per item: the first and third are picked, giving {1, 0, 1}.
        Assert.Equal(New Integer() {1, 0, 1}, body.Attribute("SELECTEDITEMS"))
        Assert.Equal(New Size(300, 260), m_size)
        ' DefaultButton 2 makes "Help" the AcceptButton, although "Skip" (index 1) is pressed.
        Assert.Equal("Help", CType(dlg.AcceptButton, Button).Text)
        ' Left justification must put the prompt's centre more than 20 pixels left of the client
        ' area's centre.
        Assert.True(m_promptCentre < -20)
    End Sub

    Private Sub PickFirstAndLast(sender As Object, e As EventArgs)
        Dim dlg As WidgetDialog = sender
        m_size = dlg.Size
        Dim prompt = Find(Of Label)(dlg, "Pick")
        ' Negative when the prompt's centre is left of the client centre; integer division keeps
        ' this in whole pixels.
        m_promptCentre = prompt.Left + prompt.Width \ 2 - dlg.ClientSize.Width \ 2
        Dim lb = Find(Of ListBox)(dlg)
        lb.SetSelected(0, True)
        lb.SetSelected(2, True)
        Find(Of Button)(dlg, "Skip").PerformClick()
    End Sub

    <Fact>
    Public Sub ComboDialogReturnsPressedButtonTextAndSelection()
        Dim body As New CommonDialogs.DCombo()
        Dim dlg = NewDialog(body)
        body.Attribute("PromptString") = "Colour"
        body.Attribute("Items") = New String() {"red", "green", "blue"}
        body.Attribute("DialogButtons") = body.DefaultButtons
        body.Attribute("Background") = Color.LightYellow
        Dim pressed = Run(dlg, body, AddressOf UnfocusAndPickGreen)
        ' Setting Focus to False must not close or hide the dialog.
        Assert.True(m_stillShown)
        ' The test expects Cancel at index 1 of DefaultButtons.
        Assert.Equal(1, pressed)
        Assert.Equal("green", body.Attribute("Text"))
        Assert.Equal(1, body.Attribute("Selection"))
        Assert.Equal(Color.LightYellow, body.Attribute("Background"))
    End Sub

    Private Sub UnfocusAndPickGreen(sender As Object, e As EventArgs)
        Dim dlg As WidgetDialog = sender
        Find(Of CommonDialogs.DCombo)(dlg).Attribute("Focus") = False
        m_stillShown = dlg.Visible
        Find(Of ComboBox)(dlg).SelectedIndex = 1
        Find(Of Button)(dlg, "Cancel").PerformClick()
    End Sub

    <Fact>
    Public Sub ClosingWithoutAButtonReturnsMinusOne()
        Dim body As New CommonDialogs.DString()
        Dim dlg = NewDialog(body)
        body.DialogButtons = body.DefaultButtons
        ' CloseIt closes the form without pressing any button.
        Assert.Equal(-1, Run(dlg, body, AddressOf CloseIt))
    End Sub

    Private Sub CloseIt(sender As Object, e As EventArgs)
        CType(sender, Form).Close()
    End Sub

    <Fact>
    Public Sub ASelfSizedDialogHoldsItsButtonRow()
        Dim body As New CommonDialogs.DString()
        Dim dlg = NewDialog(body)
        body.Attribute("PromptString") = "Keep the changes?"
        body.Attribute("DialogButtons") = New String() {"Save", "Discard", "Retry", "Help"}
        ' With no Width or Height set, the dialog sizes itself. Pressing the last of four buttons
        ' returns 3, and all four must be wholly visible.
        Assert.Equal(3, Run(dlg, body, AddressOf CountButtonsInside))
        Assert.Equal(4, m_inside)
    End Sub

    ' Counts the buttons shown whole: inside their row and the dialog's client area. Then presses
    ' the last.
    Private Sub CountButtonsInside(sender As Object, e As EventArgs)
        Dim dlg As WidgetDialog = sender
        ' The button row is taken as the parent of the first Button found.
        Dim row As Control = Find(Of Button)(dlg).Parent
        Dim seen As Rectangle = Rectangle.Intersect(row.Bounds, dlg.ClientRectangle)
        For Each b As Control In row.Controls
            Dim r As Rectangle = b.Bounds
            ' Button bounds are in the row's coordinates; adding the row's location moves them
            ' into the coordinates of seen.
            r.Offset(row.Location)
            If seen.Contains(r) Then m_inside += 1
        Next
        CType(row.Controls(row.Controls.Count - 1), Button).PerformClick()
    End Sub
End Class
