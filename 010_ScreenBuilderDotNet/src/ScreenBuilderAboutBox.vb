''' <summary>
''' The about box Help > About shows: the program's name and version, closed with OK.
''' </summary>
Public Class ScreenBuilderAboutBox
    Inherits Form

    Friend WithEvents OKButton As New Button
    Friend LabelProductName As New Label

    Public Sub New()
        Text = "About Screen Builder"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(320, 110)
        LabelProductName.SetBounds(12, 12, 296, 50)
        ' The second line shows the version of the running application's assembly, in four parts.
        LabelProductName.Text = "Screen Builder" & vbCrLf & "Version " & My.Application.Info.Version.ToString()
        OKButton.SetBounds(233, 75, 75, 23)
        OKButton.Text = "OK"
        ' Clicking OK sets the form's DialogResult, which closes the box when it was opened with
        ' ShowDialog.
        OKButton.DialogResult = DialogResult.OK
        AcceptButton = OKButton
        ' With OK as both accept and cancel button, Enter and Escape each close the box.
        CancelButton = OKButton
        Controls.Add(LabelProductName)
        Controls.Add(OKButton)
    End Sub
End Class
