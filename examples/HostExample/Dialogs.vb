''' <summary>
''' The interpreter's part for its dialog statements, and no more: each common dialog is built in a
''' WidgetDialog, given its prompt, buttons and attributes by name, laid out and shown; then the
''' button pressed (-1 when the window is closed without one) and the value entered are printed.
''' </summary>
Module Dialogs
    Private Function Show(ByVal body As Control, ByVal prompt As String, ByVal attributes As Object(,)) As Short
        Dim dlg As New WidgetDialog()
        dlg.AddDDialogControl(body)
        Dim d As IDialog = CType(body, IDialog)
        d.PromptString = prompt
        d.DialogButtons = d.DefaultButtons
        d.DefaultButton = 0
        For i As Integer = 0 To attributes.GetUpperBound(0)
            d.Attribute(CStr(attributes(i, 0))) = attributes(i, 1)
        Next
        d.FinalizeLayout()
        dlg.ShowDialog()
        Return dlg.GetSelectedButton()
    End Function

    Sub Run()
        Dim s As New CommonDialogs.DString()
        Dim b As Short = Show(s, "Your name:", {{"TITLE", "STRING dialog"}})
        Console.WriteLine("STRING: button " & b & ", text """ & s.S_TEXT & """")

        Dim l As New CommonDialogs.DList()
        b = Show(l, "Pick a fruit:", {{"TITLE", "LIST dialog"}, {"ITEMS", New String() {"apple", "banana", "cherry"}}})
        Console.WriteLine("LIST: button " & b & ", item " & l.SELECTEDITEM)

        Dim c As New CommonDialogs.DCombo()
        b = Show(c, "Pick or type a colour:", {{"TITLE", "COMBO dialog"}, {"ITEMS", New String() {"red", "green", "blue"}}, {"EDITABLE", True}})
        Console.WriteLine("COMBO: button " & b & ", text """ & c.Text & """, selection " & c.Selection)
    End Sub
End Module
