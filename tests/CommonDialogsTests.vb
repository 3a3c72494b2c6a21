Public Class CommonDialogsTests
    ' The interpreter's flow: a WidgetDialog holding the body, attributes by name, FinalizeLayout,
    ' ShowDialog. userAct runs once the dialog is on screen and plays the user (it must close it).
    Private Shared Function Run(dlg As WidgetDialog, body As IDialog, userAct As Action) As Short
        body.FinalizeLayout()
        AddHandler dlg.Shown, Sub() userAct()
        dlg.ShowDialog()
        Return dlg.GetSelectedButton()
    End Function

    Private Shared Function NewDialog(body As Control) As WidgetDialog
        Dim dlg As New WidgetDialog()
        dlg.AddDDialogControl(body)
        Return dlg
    End Function

    Private Shared Function Find(Of T As Control)(c As Control, Optional text As String = Nothing) As T
        For Each child As Control In c.Controls
            If TypeOf child Is T AndAlso (text Is Nothing OrElse child.Text = text) Then Return child
            Dim inner = Find(Of T)(child, text)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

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
        Dim where As Point, visible As Boolean
        Dim pressed = Run(dlg, body, Sub()
                                         where = dlg.Location
                                         visible = Find(Of Label)(dlg, "Your name?").Visible AndAlso Find(Of TextBox)(dlg).Visible
                                         Find(Of TextBox)(dlg).Text = "Ann"
                                         CType(dlg.AcceptButton, Button).PerformClick()
                                     End Sub)
        Assert.Equal(0, pressed)
        Assert.Equal("Ann", body.Attribute("S_TEXT"))
        Assert.True(visible)
        Assert.Equal(New Point(40, 30), where)
        Assert.Equal("Name", dlg.Text)
        Assert.Equal(16.0F, dlg.Font.Size)
        Assert.Equal("8 BY 16", body.Attribute("FONTS"))
        Assert.False(body.Attribute("Closeable"))
    End Sub

    <Fact>
    Public Sub ListDialogReturnsPressedButtonAndSelection()
        Dim body As New CommonDialogs.DList()
        Dim dlg = NewDialog(body)
        body.Attribute("PromptString") = "Pick"
        body.Attribute("Items") = {"one", "two", "three"}
        body.Attribute("MultiSelect") = True
        body.Attribute("DialogButtons") = {"Take", "Skip", "Help"}
        body.Attribute("DefaultButton") = 2
        body.Attribute("Justification") = DialogJustification.Left
        body.Attribute("Width") = 300
        body.Attribute("Height") = 260
        Dim size As Size, promptCentre As Integer
        Dim pressed = Run(dlg, body, Sub()
                                         size = dlg.Size
                                         Dim prompt = Find(Of Label)(dlg, "Pick")
                                         promptCentre = prompt.Left + prompt.Width \ 2 - dlg.ClientSize.Width \ 2
                                         Dim lb = Find(Of ListBox)(dlg)
                                         lb.SetSelected(0, True)
                                         lb.SetSelected(2, True)
                                         Find(Of Button)(dlg, "Skip").PerformClick()
                                     End Sub)
        Assert.Equal(1, pressed)
        Assert.Equal({1, 0, 1}, body.Attribute("SELECTEDITEMS"))
        Assert.Equal(New Size(300, 260), size)
        Assert.Equal("Help", CType(dlg.AcceptButton, Button).Text)
        Assert.True(promptCentre < -20)
    End Sub

    <Fact>
    Public Sub ComboDialogReturnsPressedButtonTextAndSelection()
        Dim body As New CommonDialogs.DCombo()
        Dim dlg = NewDialog(body)
        body.Attribute("PromptString") = "Colour"
        body.Attribute("Items") = {"red", "green", "blue"}
        body.Attribute("DialogButtons") = body.DefaultButtons
        body.Attribute("Background") = Color.LightYellow
        Dim stillShown As Boolean
        Dim pressed = Run(dlg, body, Sub()
                                         body.Attribute("Focus") = False
                                         stillShown = dlg.Visible
                                         Find(Of ComboBox)(dlg).SelectedIndex = 1
                                         Find(Of Button)(dlg, "Cancel").PerformClick()
                                     End Sub)
        Assert.True(stillShown)
        Assert.Equal(1, pressed)
        Assert.Equal("green", body.Attribute("Text"))
        Assert.Equal(1, body.Attribute("Selection"))
        Assert.Equal(Color.LightYellow, body.Attribute("Background"))
    End Sub

    <Fact>
    Public Sub ClosingWithoutAButtonReturnsMinusOne()
        For Each body As Control In {New CommonDialogs.DString(), New CommonDialogs.DList(), New CommonDialogs.DCombo()}
            Dim dlg = NewDialog(body)
            Dim d = CType(body, IDialog)
            d.DialogButtons = d.DefaultButtons
            Assert.Equal(-1, Run(dlg, d, Sub() dlg.Close()))
        Next
    End Sub
End Class
