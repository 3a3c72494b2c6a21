Partial Class WidgetForm

    Private Sub InitializeComponent()
        SuspendLayout()
        'WidgetForm
        Visible = False

        ClientSize = New System.Drawing.Size(292, 266)
        Name = "WidgetForm"
        StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Location = WidgetSharedLibrary.ReconcileCoordinates(0, 0)
        ResumeLayout(False)
    End Sub
End Class
