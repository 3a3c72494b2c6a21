Partial Class WidgetDialog

    Public WithEvents m_autoTimeout As System.Windows.Forms.Timer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents MainPanel As System.Windows.Forms.Panel
    Friend WithEvents m_buttonPanel As CustomFlowLayoutPanel

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.m_buttonPanel = New CustomFlowLayoutPanel()
        Me.m_autoTimeout = New System.Windows.Forms.Timer(Me.components)
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.MainPanel = New System.Windows.Forms.Panel()
        Me.SuspendLayout()
        '
        'm_buttonPanel
        '
        Me.m_buttonPanel.AutoSize = True
        Me.m_buttonPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.m_buttonPanel.Location = New System.Drawing.Point(0, 56)
        Me.m_buttonPanel.Margin = New System.Windows.Forms.Padding(10)
        Me.m_buttonPanel.Name = "m_buttonPanel"
        Me.m_buttonPanel.Padding = New System.Windows.Forms.Padding(10)
        Me.m_buttonPanel.Size = New System.Drawing.Size(165, 20)
        Me.m_buttonPanel.TabIndex = 1
        Me.m_buttonPanel.WrapContents = False
        '
        'Panel2
        '
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel2.Location = New System.Drawing.Point(155, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(10, 56)
        Me.Panel2.TabIndex = 3
        '
        'MainPanel
        '
        Me.MainPanel.AutoSize = True
        Me.MainPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MainPanel.Location = New System.Drawing.Point(0, 0)
        Me.MainPanel.Name = "MainPanel"
        Me.MainPanel.Size = New System.Drawing.Size(155, 56)
        Me.MainPanel.TabIndex = 4
        '
        'WidgetDialog
        '
        Me.A_SYS_MENU = New String() {}
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(165, 76)
        Me.Controls.Add(Me.MainPanel)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.m_buttonPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "WidgetDialog"
        Me.Resizable = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.SystemMenu = New String() {}
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
