Partial Class WidgetClientWindow

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        Me.BackColor = System.Drawing.Color.Thistle
        Me.TransparencyKey = System.Drawing.Color.Thistle
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "Widget Client Window"
        Me.ShowInTaskbar = False
        Me.ShowIcon = False
        SetRegions(Me, System.EventArgs.Empty)
        Me.ResumeLayout(False)
    End Sub
End Class
