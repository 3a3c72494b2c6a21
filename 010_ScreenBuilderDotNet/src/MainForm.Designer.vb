<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.m_MenuStrip = New System.Windows.Forms.MenuStrip
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.NewToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.OpenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.toolStripSeparator = New System.Windows.Forms.ToolStripSeparator
        Me.SaveToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SaveAsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.toolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.EditToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.UndoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.RedoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.toolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator
        Me.CutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CopyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.PasteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.Delete = New System.Windows.Forms.ToolStripMenuItem
        Me.toolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator
        Me.SelectAllToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ViewToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolboxToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.PropertiesWindowToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ContentsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.IndexToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SearchToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.toolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.m_ToolStrip = New System.Windows.Forms.ToolStrip
        Me.NewToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.OpenToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.SaveToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.toolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator
        Me.CutToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.CopyToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.PasteToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.DeleteButton = New System.Windows.Forms.ToolStripButton
        Me.toolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator
        Me.HelpToolStripButton = New System.Windows.Forms.ToolStripButton
        Me.m_DockableToolboxContainer = New System.Windows.Forms.Panel
        Me.BpToolbox1 = New ScreenBuilderDotNet.BPToolbox
        Me.m_DockableToolstripDragBar = New System.Windows.Forms.ToolStrip
        Me.ToolStripButton2 = New System.Windows.Forms.ToolStripButton
        Me.Splitter1 = New System.Windows.Forms.Splitter
        Me.m_MainWindow = New System.Windows.Forms.Panel
        Me.Splitter2 = New System.Windows.Forms.Splitter
        Me.m_DockablePropertyContainer = New System.Windows.Forms.Panel
        Me.PropertyGrid1 = New System.Windows.Forms.PropertyGrid
        Me.m_currentWidgetCombo = New System.Windows.Forms.ComboBox
        Me.m_DockablePropertyDragBar = New System.Windows.Forms.ToolStrip
        Me.ToolStripButton1 = New System.Windows.Forms.ToolStripButton
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip
        Me.AlignLeft = New System.Windows.Forms.ToolStripButton
        Me.AlignCenter = New System.Windows.Forms.ToolStripButton
        Me.AlignRight = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator
        Me.AlignTop = New System.Windows.Forms.ToolStripButton
        Me.AlignMiddle = New System.Windows.Forms.ToolStripButton
        Me.AlignBottom = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator
        Me.MakeSameWidth = New System.Windows.Forms.ToolStripButton
        Me.MakeSameHeight = New System.Windows.Forms.ToolStripButton
        Me.MakeSameSize = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator10 = New System.Windows.Forms.ToolStripSeparator
        Me.DistributeHorizontally = New System.Windows.Forms.ToolStripButton
        Me.IncreaseHorizontalSpacing = New System.Windows.Forms.ToolStripButton
        Me.DecreaseHorizontalSpacing = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator11 = New System.Windows.Forms.ToolStripSeparator
        Me.DistributeVertically = New System.Windows.Forms.ToolStripButton
        Me.IncreaseVerticalSpacing = New System.Windows.Forms.ToolStripButton
        Me.DecreaseVerticalSpacing = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator12 = New System.Windows.Forms.ToolStripSeparator
        Me.BringToFrontButton = New System.Windows.Forms.ToolStripButton
        Me.SendToBackButton = New System.Windows.Forms.ToolStripButton
        Me.BringForward = New System.Windows.Forms.ToolStripButton
        Me.SendBackward = New System.Windows.Forms.ToolStripButton
        Me.m_helpProvider = New System.Windows.Forms.HelpProvider
        Me.m_MenuStrip.SuspendLayout()
        Me.m_ToolStrip.SuspendLayout()
        Me.m_DockableToolboxContainer.SuspendLayout()
        Me.m_DockableToolstripDragBar.SuspendLayout()
        Me.m_DockablePropertyContainer.SuspendLayout()
        Me.m_DockablePropertyDragBar.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'm_MenuStrip
        '
        Me.m_MenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.EditToolStripMenuItem, Me.ViewToolStripMenuItem, Me.HelpToolStripMenuItem})
        Me.m_MenuStrip.Location = New System.Drawing.Point(0, 0)
        Me.m_MenuStrip.Name = "m_MenuStrip"
        Me.m_MenuStrip.Size = New System.Drawing.Size(784, 24)
        Me.m_MenuStrip.TabIndex = 0
        Me.m_MenuStrip.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NewToolStripMenuItem, Me.OpenToolStripMenuItem, Me.toolStripSeparator, Me.SaveToolStripMenuItem, Me.SaveAsToolStripMenuItem, Me.toolStripSeparator1, Me.ExitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(35, 20)
        Me.FileToolStripMenuItem.Text = "&File"
        '
        'NewToolStripMenuItem
        '
        Me.NewToolStripMenuItem.Image = CType(resources.GetObject("NewToolStripMenuItem.Image"), System.Drawing.Image)
        Me.NewToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.NewToolStripMenuItem.Name = "NewToolStripMenuItem"
        Me.NewToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.N), System.Windows.Forms.Keys)
        Me.NewToolStripMenuItem.Size = New System.Drawing.Size(151, 22)
        Me.NewToolStripMenuItem.Text = "&New"
        '
        'OpenToolStripMenuItem
        '
        Me.OpenToolStripMenuItem.Image = CType(resources.GetObject("OpenToolStripMenuItem.Image"), System.Drawing.Image)
        Me.OpenToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.OpenToolStripMenuItem.Name = "OpenToolStripMenuItem"
        Me.OpenToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.O), System.Windows.Forms.Keys)
        Me.OpenToolStripMenuItem.Size = New System.Drawing.Size(151, 22)
        Me.OpenToolStripMenuItem.Text = "&Open"
        '
        'toolStripSeparator
        '
        Me.toolStripSeparator.Name = "toolStripSeparator"
        Me.toolStripSeparator.Size = New System.Drawing.Size(148, 6)
        '
        'SaveToolStripMenuItem
        '
        Me.SaveToolStripMenuItem.Image = CType(resources.GetObject("SaveToolStripMenuItem.Image"), System.Drawing.Image)
        Me.SaveToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SaveToolStripMenuItem.Name = "SaveToolStripMenuItem"
        Me.SaveToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.S), System.Windows.Forms.Keys)
        Me.SaveToolStripMenuItem.Size = New System.Drawing.Size(151, 22)
        Me.SaveToolStripMenuItem.Text = "&Save"
        '
        'SaveAsToolStripMenuItem
        '
        Me.SaveAsToolStripMenuItem.Name = "SaveAsToolStripMenuItem"
        Me.SaveAsToolStripMenuItem.Size = New System.Drawing.Size(151, 22)
        Me.SaveAsToolStripMenuItem.Text = "Save &As"
        '
        'toolStripSeparator1
        '
        Me.toolStripSeparator1.Name = "toolStripSeparator1"
        Me.toolStripSeparator1.Size = New System.Drawing.Size(148, 6)
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(151, 22)
        Me.ExitToolStripMenuItem.Text = "E&xit"
        '
        'EditToolStripMenuItem
        '
        Me.EditToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.UndoToolStripMenuItem, Me.RedoToolStripMenuItem, Me.toolStripSeparator3, Me.CutToolStripMenuItem, Me.CopyToolStripMenuItem, Me.PasteToolStripMenuItem, Me.Delete, Me.toolStripSeparator4, Me.SelectAllToolStripMenuItem})
        Me.EditToolStripMenuItem.Name = "EditToolStripMenuItem"
        Me.EditToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.EditToolStripMenuItem.Text = "&Edit"
        '
        'UndoToolStripMenuItem
        '
        Me.UndoToolStripMenuItem.Name = "UndoToolStripMenuItem"
        Me.UndoToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Z), System.Windows.Forms.Keys)
        Me.UndoToolStripMenuItem.Size = New System.Drawing.Size(150, 22)
        Me.UndoToolStripMenuItem.Text = "&Undo"
        '
        'RedoToolStripMenuItem
        '
        Me.RedoToolStripMenuItem.Name = "RedoToolStripMenuItem"
        Me.RedoToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Y), System.Windows.Forms.Keys)
        Me.RedoToolStripMenuItem.Size = New System.Drawing.Size(150, 22)
        Me.RedoToolStripMenuItem.Text = "&Redo"
        '
        'toolStripSeparator3
        '
        Me.toolStripSeparator3.Name = "toolStripSeparator3"
        Me.toolStripSeparator3.Size = New System.Drawing.Size(147, 6)
        '
        'CutToolStripMenuItem
        '
        Me.CutToolStripMenuItem.Image = CType(resources.GetObject("CutToolStripMenuItem.Image"), System.Drawing.Image)
        Me.CutToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.CutToolStripMenuItem.Name = "CutToolStripMenuItem"
        Me.CutToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.X), System.Windows.Forms.Keys)
        Me.CutToolStripMenuItem.Size = New System.Drawing.Size(150, 22)
        Me.CutToolStripMenuItem.Text = "Cu&t"
        '
        'CopyToolStripMenuItem
        '
        Me.CopyToolStripMenuItem.Image = CType(resources.GetObject("CopyToolStripMenuItem.Image"), System.Drawing.Image)
        Me.CopyToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.CopyToolStripMenuItem.Name = "CopyToolStripMenuItem"
        Me.CopyToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.C), System.Windows.Forms.Keys)
        Me.CopyToolStripMenuItem.Size = New System.Drawing.Size(150, 22)
        Me.CopyToolStripMenuItem.Text = "&Copy"
        '
        'PasteToolStripMenuItem
        '
        Me.PasteToolStripMenuItem.Image = CType(resources.GetObject("PasteToolStripMenuItem.Image"), System.Drawing.Image)
        Me.PasteToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.PasteToolStripMenuItem.Name = "PasteToolStripMenuItem"
        Me.PasteToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.V), System.Windows.Forms.Keys)
        Me.PasteToolStripMenuItem.Size = New System.Drawing.Size(150, 22)
        Me.PasteToolStripMenuItem.Text = "&Paste"
        '
        'Delete
        '
        Me.Delete.Image = CType(resources.GetObject("Delete.Image"), System.Drawing.Image)
        Me.Delete.Name = "Delete"
        Me.Delete.Size = New System.Drawing.Size(150, 22)
        Me.Delete.Text = "Delete"
        '
        'toolStripSeparator4
        '
        Me.toolStripSeparator4.Name = "toolStripSeparator4"
        Me.toolStripSeparator4.Size = New System.Drawing.Size(147, 6)
        '
        'SelectAllToolStripMenuItem
        '
        Me.SelectAllToolStripMenuItem.Name = "SelectAllToolStripMenuItem"
        Me.SelectAllToolStripMenuItem.Size = New System.Drawing.Size(150, 22)
        Me.SelectAllToolStripMenuItem.Text = "Select &All"
        '
        'ViewToolStripMenuItem
        '
        Me.ViewToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolboxToolStripMenuItem, Me.PropertiesWindowToolStripMenuItem})
        Me.ViewToolStripMenuItem.Name = "ViewToolStripMenuItem"
        Me.ViewToolStripMenuItem.Size = New System.Drawing.Size(41, 20)
        Me.ViewToolStripMenuItem.Text = "View"
        '
        'ToolboxToolStripMenuItem
        '
        Me.ToolboxToolStripMenuItem.Checked = True
        Me.ToolboxToolStripMenuItem.CheckOnClick = True
        Me.ToolboxToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ToolboxToolStripMenuItem.Name = "ToolboxToolStripMenuItem"
        Me.ToolboxToolStripMenuItem.Size = New System.Drawing.Size(175, 22)
        Me.ToolboxToolStripMenuItem.Text = "Toolbox"
        '
        'PropertiesWindowToolStripMenuItem
        '
        Me.PropertiesWindowToolStripMenuItem.Checked = True
        Me.PropertiesWindowToolStripMenuItem.CheckOnClick = True
        Me.PropertiesWindowToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.PropertiesWindowToolStripMenuItem.Name = "PropertiesWindowToolStripMenuItem"
        Me.PropertiesWindowToolStripMenuItem.Size = New System.Drawing.Size(175, 22)
        Me.PropertiesWindowToolStripMenuItem.Text = "Properties Window"
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ContentsToolStripMenuItem, Me.IndexToolStripMenuItem, Me.SearchToolStripMenuItem, Me.toolStripSeparator5, Me.AboutToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(40, 20)
        Me.HelpToolStripMenuItem.Text = "&Help"
        '
        'ContentsToolStripMenuItem
        '
        Me.ContentsToolStripMenuItem.Name = "ContentsToolStripMenuItem"
        Me.ContentsToolStripMenuItem.Size = New System.Drawing.Size(129, 22)
        Me.ContentsToolStripMenuItem.Text = "&Contents"
        '
        'IndexToolStripMenuItem
        '
        Me.IndexToolStripMenuItem.Name = "IndexToolStripMenuItem"
        Me.IndexToolStripMenuItem.Size = New System.Drawing.Size(129, 22)
        Me.IndexToolStripMenuItem.Text = "&Index"
        '
        'SearchToolStripMenuItem
        '
        Me.SearchToolStripMenuItem.Name = "SearchToolStripMenuItem"
        Me.SearchToolStripMenuItem.Size = New System.Drawing.Size(129, 22)
        Me.SearchToolStripMenuItem.Text = "&Search"
        '
        'toolStripSeparator5
        '
        Me.toolStripSeparator5.Name = "toolStripSeparator5"
        Me.toolStripSeparator5.Size = New System.Drawing.Size(126, 6)
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(129, 22)
        Me.AboutToolStripMenuItem.Text = "&About..."
        '
        'm_ToolStrip
        '
        Me.m_ToolStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NewToolStripButton, Me.OpenToolStripButton, Me.SaveToolStripButton, Me.toolStripSeparator6, Me.CutToolStripButton, Me.CopyToolStripButton, Me.PasteToolStripButton, Me.DeleteButton, Me.toolStripSeparator7, Me.HelpToolStripButton})
        Me.m_ToolStrip.Location = New System.Drawing.Point(0, 24)
        Me.m_ToolStrip.Name = "m_ToolStrip"
        Me.m_ToolStrip.Size = New System.Drawing.Size(784, 25)
        Me.m_ToolStrip.TabIndex = 1
        Me.m_ToolStrip.Text = "ToolStrip1"
        '
        'NewToolStripButton
        '
        Me.NewToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.NewToolStripButton.Image = CType(resources.GetObject("NewToolStripButton.Image"), System.Drawing.Image)
        Me.NewToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.NewToolStripButton.Name = "NewToolStripButton"
        Me.NewToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.NewToolStripButton.Text = "&New"
        '
        'OpenToolStripButton
        '
        Me.OpenToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.OpenToolStripButton.Image = CType(resources.GetObject("OpenToolStripButton.Image"), System.Drawing.Image)
        Me.OpenToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.OpenToolStripButton.Name = "OpenToolStripButton"
        Me.OpenToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.OpenToolStripButton.Text = "&Open"
        '
        'SaveToolStripButton
        '
        Me.SaveToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.SaveToolStripButton.Image = CType(resources.GetObject("SaveToolStripButton.Image"), System.Drawing.Image)
        Me.SaveToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SaveToolStripButton.Name = "SaveToolStripButton"
        Me.SaveToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.SaveToolStripButton.Text = "&Save"
        '
        'toolStripSeparator6
        '
        Me.toolStripSeparator6.Name = "toolStripSeparator6"
        Me.toolStripSeparator6.Size = New System.Drawing.Size(6, 25)
        '
        'CutToolStripButton
        '
        Me.CutToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.CutToolStripButton.Image = CType(resources.GetObject("CutToolStripButton.Image"), System.Drawing.Image)
        Me.CutToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.CutToolStripButton.Name = "CutToolStripButton"
        Me.CutToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.CutToolStripButton.Text = "C&ut"
        '
        'CopyToolStripButton
        '
        Me.CopyToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.CopyToolStripButton.Image = CType(resources.GetObject("CopyToolStripButton.Image"), System.Drawing.Image)
        Me.CopyToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.CopyToolStripButton.Name = "CopyToolStripButton"
        Me.CopyToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.CopyToolStripButton.Text = "&Copy"
        '
        'PasteToolStripButton
        '
        Me.PasteToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.PasteToolStripButton.Image = CType(resources.GetObject("PasteToolStripButton.Image"), System.Drawing.Image)
        Me.PasteToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.PasteToolStripButton.Name = "PasteToolStripButton"
        Me.PasteToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.PasteToolStripButton.Text = "&Paste"
        '
        'DeleteButton
        '
        Me.DeleteButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.DeleteButton.Image = CType(resources.GetObject("DeleteButton.Image"), System.Drawing.Image)
        Me.DeleteButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.DeleteButton.Name = "DeleteButton"
        Me.DeleteButton.Size = New System.Drawing.Size(23, 22)
        Me.DeleteButton.Text = "Delete"
        '
        'toolStripSeparator7
        '
        Me.toolStripSeparator7.Name = "toolStripSeparator7"
        Me.toolStripSeparator7.Size = New System.Drawing.Size(6, 25)
        '
        'HelpToolStripButton
        '
        Me.HelpToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.HelpToolStripButton.Image = CType(resources.GetObject("HelpToolStripButton.Image"), System.Drawing.Image)
        Me.HelpToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.HelpToolStripButton.Name = "HelpToolStripButton"
        Me.HelpToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.HelpToolStripButton.Text = "He&lp"
        '
        'm_DockableToolboxContainer
        '
        Me.m_DockableToolboxContainer.Controls.Add(Me.BpToolbox1)
        Me.m_DockableToolboxContainer.Controls.Add(Me.m_DockableToolstripDragBar)
        Me.m_DockableToolboxContainer.Dock = System.Windows.Forms.DockStyle.Left
        Me.m_DockableToolboxContainer.Location = New System.Drawing.Point(0, 74)
        Me.m_DockableToolboxContainer.Name = "m_DockableToolboxContainer"
        Me.m_DockableToolboxContainer.Size = New System.Drawing.Size(200, 490)
        Me.m_DockableToolboxContainer.TabIndex = 2
        '
        'BpToolbox1
        '
        Me.BpToolbox1.DesignerHost = Nothing
        Me.BpToolbox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BpToolbox1.FilePath = Nothing
        Me.BpToolbox1.Items = Nothing
        Me.BpToolbox1.Location = New System.Drawing.Point(0, 25)
        Me.BpToolbox1.Name = "BpToolbox1"
        Me.BpToolbox1.SelectedCategory = Nothing
        Me.BpToolbox1.Size = New System.Drawing.Size(200, 465)
        Me.BpToolbox1.TabIndex = 1
        '
        'm_DockableToolstripDragBar
        '
        Me.m_DockableToolstripDragBar.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.m_DockableToolstripDragBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripButton2})
        Me.m_DockableToolstripDragBar.Location = New System.Drawing.Point(0, 0)
        Me.m_DockableToolstripDragBar.Name = "m_DockableToolstripDragBar"
        Me.m_DockableToolstripDragBar.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.m_DockableToolstripDragBar.ShowItemToolTips = False
        Me.m_DockableToolstripDragBar.Size = New System.Drawing.Size(200, 25)
        Me.m_DockableToolstripDragBar.Stretch = True
        Me.m_DockableToolstripDragBar.TabIndex = 0
        Me.m_DockableToolstripDragBar.Text = "Toolbox"
        '
        'ToolStripButton2
        '
        Me.ToolStripButton2.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButton2.Image = CType(resources.GetObject("ToolStripButton2.Image"), System.Drawing.Image)
        Me.ToolStripButton2.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton2.Name = "ToolStripButton2"
        Me.ToolStripButton2.Size = New System.Drawing.Size(23, 22)
        Me.ToolStripButton2.Text = "m_dockableToolCloseButton"
        '
        'Splitter1
        '
        Me.Splitter1.Location = New System.Drawing.Point(200, 74)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(3, 490)
        Me.Splitter1.TabIndex = 3
        Me.Splitter1.TabStop = False
        '
        'm_MainWindow
        '
        Me.m_MainWindow.BackColor = System.Drawing.SystemColors.ControlDark
        Me.m_MainWindow.Dock = System.Windows.Forms.DockStyle.Fill
        Me.m_MainWindow.Location = New System.Drawing.Point(200, 74)
        Me.m_MainWindow.Name = "m_MainWindow"
        Me.m_MainWindow.Size = New System.Drawing.Size(384, 490)
        Me.m_MainWindow.TabIndex = 4
        '
        'Splitter2
        '
        Me.Splitter2.Dock = System.Windows.Forms.DockStyle.Right
        Me.Splitter2.Location = New System.Drawing.Point(581, 74)
        Me.Splitter2.Name = "Splitter2"
        Me.Splitter2.Size = New System.Drawing.Size(3, 490)
        Me.Splitter2.TabIndex = 5
        Me.Splitter2.TabStop = False
        '
        'm_DockablePropertyContainer
        '
        Me.m_DockablePropertyContainer.Controls.Add(Me.PropertyGrid1)
        Me.m_DockablePropertyContainer.Controls.Add(Me.m_currentWidgetCombo)
        Me.m_DockablePropertyContainer.Controls.Add(Me.m_DockablePropertyDragBar)
        Me.m_DockablePropertyContainer.Dock = System.Windows.Forms.DockStyle.Right
        Me.m_DockablePropertyContainer.Location = New System.Drawing.Point(584, 74)
        Me.m_DockablePropertyContainer.Name = "m_DockablePropertyContainer"
        Me.m_DockablePropertyContainer.Size = New System.Drawing.Size(200, 490)
        Me.m_DockablePropertyContainer.TabIndex = 6
        '
        'PropertyGrid1
        '
        Me.PropertyGrid1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertyGrid1.Location = New System.Drawing.Point(0, 46)
        Me.PropertyGrid1.Name = "PropertyGrid1"
        Me.PropertyGrid1.PropertySort = System.Windows.Forms.PropertySort.Alphabetical
        Me.PropertyGrid1.Size = New System.Drawing.Size(200, 444)
        Me.PropertyGrid1.TabIndex = 1
        '
        'm_currentWidgetCombo
        '
        Me.m_currentWidgetCombo.Dock = System.Windows.Forms.DockStyle.Top
        Me.m_currentWidgetCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.m_currentWidgetCombo.FormattingEnabled = True
        Me.m_currentWidgetCombo.Location = New System.Drawing.Point(0, 25)
        Me.m_currentWidgetCombo.Name = "m_currentWidgetCombo"
        Me.m_currentWidgetCombo.Size = New System.Drawing.Size(200, 21)
        Me.m_currentWidgetCombo.TabIndex = 2
        '
        'm_DockablePropertyDragBar
        '
        Me.m_DockablePropertyDragBar.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.m_DockablePropertyDragBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripButton1})
        Me.m_DockablePropertyDragBar.Location = New System.Drawing.Point(0, 0)
        Me.m_DockablePropertyDragBar.Name = "m_DockablePropertyDragBar"
        Me.m_DockablePropertyDragBar.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.m_DockablePropertyDragBar.Size = New System.Drawing.Size(200, 25)
        Me.m_DockablePropertyDragBar.Stretch = True
        Me.m_DockablePropertyDragBar.TabIndex = 0
        Me.m_DockablePropertyDragBar.Text = "Properties"
        '
        'ToolStripButton1
        '
        Me.ToolStripButton1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButton1.Image = CType(resources.GetObject("ToolStripButton1.Image"), System.Drawing.Image)
        Me.ToolStripButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton1.Name = "ToolStripButton1"
        Me.ToolStripButton1.Size = New System.Drawing.Size(23, 22)
        Me.ToolStripButton1.Text = "m_DockablePropCloseButton"
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AlignLeft, Me.AlignCenter, Me.AlignRight, Me.ToolStripSeparator8, Me.AlignTop, Me.AlignMiddle, Me.AlignBottom, Me.ToolStripSeparator9, Me.MakeSameWidth, Me.MakeSameHeight, Me.MakeSameSize, Me.ToolStripSeparator10, Me.DistributeHorizontally, Me.IncreaseHorizontalSpacing, Me.DecreaseHorizontalSpacing, Me.ToolStripSeparator11, Me.DistributeVertically, Me.IncreaseVerticalSpacing, Me.DecreaseVerticalSpacing, Me.ToolStripSeparator12, Me.BringToFrontButton, Me.SendToBackButton, Me.BringForward, Me.SendBackward})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 49)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(784, 25)
        Me.ToolStrip1.TabIndex = 7
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'AlignLeft
        '
        Me.AlignLeft.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.AlignLeft.Image = CType(resources.GetObject("AlignLeft.Image"), System.Drawing.Image)
        Me.AlignLeft.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.AlignLeft.Name = "AlignLeft"
        Me.AlignLeft.Size = New System.Drawing.Size(23, 22)
        Me.AlignLeft.Text = "Align Left"
        '
        'AlignCenter
        '
        Me.AlignCenter.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.AlignCenter.Image = CType(resources.GetObject("AlignCenter.Image"), System.Drawing.Image)
        Me.AlignCenter.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.AlignCenter.Name = "AlignCenter"
        Me.AlignCenter.Size = New System.Drawing.Size(23, 22)
        Me.AlignCenter.Text = "Align Horizontal Center"
        '
        'AlignRight
        '
        Me.AlignRight.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.AlignRight.Image = CType(resources.GetObject("AlignRight.Image"), System.Drawing.Image)
        Me.AlignRight.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.AlignRight.Name = "AlignRight"
        Me.AlignRight.Size = New System.Drawing.Size(23, 22)
        Me.AlignRight.Text = "Align Right"
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(6, 25)
        '
        'AlignTop
        '
        Me.AlignTop.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.AlignTop.Image = CType(resources.GetObject("AlignTop.Image"), System.Drawing.Image)
        Me.AlignTop.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.AlignTop.Name = "AlignTop"
        Me.AlignTop.Size = New System.Drawing.Size(23, 22)
        Me.AlignTop.Text = "Align Top"
        '
        'AlignMiddle
        '
        Me.AlignMiddle.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.AlignMiddle.Image = CType(resources.GetObject("AlignMiddle.Image"), System.Drawing.Image)
        Me.AlignMiddle.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.AlignMiddle.Name = "AlignMiddle"
        Me.AlignMiddle.Size = New System.Drawing.Size(23, 22)
        Me.AlignMiddle.Text = "Align Vertical Center"
        '
        'AlignBottom
        '
        Me.AlignBottom.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.AlignBottom.Image = CType(resources.GetObject("AlignBottom.Image"), System.Drawing.Image)
        Me.AlignBottom.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.AlignBottom.Name = "AlignBottom"
        Me.AlignBottom.Size = New System.Drawing.Size(23, 22)
        Me.AlignBottom.Text = "Align Bottom"
        '
        'ToolStripSeparator9
        '
        Me.ToolStripSeparator9.Name = "ToolStripSeparator9"
        Me.ToolStripSeparator9.Size = New System.Drawing.Size(6, 25)
        '
        'MakeSameWidth
        '
        Me.MakeSameWidth.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.MakeSameWidth.Image = CType(resources.GetObject("MakeSameWidth.Image"), System.Drawing.Image)
        Me.MakeSameWidth.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.MakeSameWidth.Name = "MakeSameWidth"
        Me.MakeSameWidth.Size = New System.Drawing.Size(23, 22)
        Me.MakeSameWidth.Text = "Make Same Width"
        '
        'MakeSameHeight
        '
        Me.MakeSameHeight.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.MakeSameHeight.Image = CType(resources.GetObject("MakeSameHeight.Image"), System.Drawing.Image)
        Me.MakeSameHeight.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.MakeSameHeight.Name = "MakeSameHeight"
        Me.MakeSameHeight.Size = New System.Drawing.Size(23, 22)
        Me.MakeSameHeight.Text = "Make Same Height"
        '
        'MakeSameSize
        '
        Me.MakeSameSize.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.MakeSameSize.Image = CType(resources.GetObject("MakeSameSize.Image"), System.Drawing.Image)
        Me.MakeSameSize.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.MakeSameSize.Name = "MakeSameSize"
        Me.MakeSameSize.Size = New System.Drawing.Size(23, 22)
        Me.MakeSameSize.Text = "Make Same Size"
        '
        'ToolStripSeparator10
        '
        Me.ToolStripSeparator10.Name = "ToolStripSeparator10"
        Me.ToolStripSeparator10.Size = New System.Drawing.Size(6, 25)
        '
        'DistributeHorizontally
        '
        Me.DistributeHorizontally.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.DistributeHorizontally.Image = CType(resources.GetObject("DistributeHorizontally.Image"), System.Drawing.Image)
        Me.DistributeHorizontally.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.DistributeHorizontally.Name = "DistributeHorizontally"
        Me.DistributeHorizontally.Size = New System.Drawing.Size(23, 22)
        Me.DistributeHorizontally.Text = "Distribute Horizontally"
        '
        'IncreaseHorizontalSpacing
        '
        Me.IncreaseHorizontalSpacing.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.IncreaseHorizontalSpacing.Image = CType(resources.GetObject("IncreaseHorizontalSpacing.Image"), System.Drawing.Image)
        Me.IncreaseHorizontalSpacing.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.IncreaseHorizontalSpacing.Name = "IncreaseHorizontalSpacing"
        Me.IncreaseHorizontalSpacing.Size = New System.Drawing.Size(23, 22)
        Me.IncreaseHorizontalSpacing.Text = "Increase Horizontal Spacing"
        '
        'DecreaseHorizontalSpacing
        '
        Me.DecreaseHorizontalSpacing.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.DecreaseHorizontalSpacing.Image = CType(resources.GetObject("DecreaseHorizontalSpacing.Image"), System.Drawing.Image)
        Me.DecreaseHorizontalSpacing.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.DecreaseHorizontalSpacing.Name = "DecreaseHorizontalSpacing"
        Me.DecreaseHorizontalSpacing.Size = New System.Drawing.Size(23, 22)
        Me.DecreaseHorizontalSpacing.Text = "Decrease Horizontal Spacing"
        '
        'ToolStripSeparator11
        '
        Me.ToolStripSeparator11.Name = "ToolStripSeparator11"
        Me.ToolStripSeparator11.Size = New System.Drawing.Size(6, 25)
        '
        'DistributeVertically
        '
        Me.DistributeVertically.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.DistributeVertically.Image = CType(resources.GetObject("DistributeVertically.Image"), System.Drawing.Image)
        Me.DistributeVertically.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.DistributeVertically.Name = "DistributeVertically"
        Me.DistributeVertically.Size = New System.Drawing.Size(23, 22)
        Me.DistributeVertically.Text = "Distribute Vertically"
        '
        'IncreaseVerticalSpacing
        '
        Me.IncreaseVerticalSpacing.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.IncreaseVerticalSpacing.Image = CType(resources.GetObject("IncreaseVerticalSpacing.Image"), System.Drawing.Image)
        Me.IncreaseVerticalSpacing.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.IncreaseVerticalSpacing.Name = "IncreaseVerticalSpacing"
        Me.IncreaseVerticalSpacing.Size = New System.Drawing.Size(23, 22)
        Me.IncreaseVerticalSpacing.Text = "Increase Vertical Spacing"
        '
        'DecreaseVerticalSpacing
        '
        Me.DecreaseVerticalSpacing.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.DecreaseVerticalSpacing.Image = CType(resources.GetObject("DecreaseVerticalSpacing.Image"), System.Drawing.Image)
        Me.DecreaseVerticalSpacing.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.DecreaseVerticalSpacing.Name = "DecreaseVerticalSpacing"
        Me.DecreaseVerticalSpacing.Size = New System.Drawing.Size(23, 22)
        Me.DecreaseVerticalSpacing.Text = "Decrease Vertical Spacing"
        '
        'ToolStripSeparator12
        '
        Me.ToolStripSeparator12.Name = "ToolStripSeparator12"
        Me.ToolStripSeparator12.Size = New System.Drawing.Size(6, 25)
        '
        'BringToFrontButton
        '
        Me.BringToFrontButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BringToFrontButton.Image = CType(resources.GetObject("BringToFrontButton.Image"), System.Drawing.Image)
        Me.BringToFrontButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BringToFrontButton.Name = "BringToFrontButton"
        Me.BringToFrontButton.Size = New System.Drawing.Size(23, 22)
        Me.BringToFrontButton.Text = "Bring To Front"
        '
        'SendToBackButton
        '
        Me.SendToBackButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.SendToBackButton.Image = CType(resources.GetObject("SendToBackButton.Image"), System.Drawing.Image)
        Me.SendToBackButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SendToBackButton.Name = "SendToBackButton"
        Me.SendToBackButton.Size = New System.Drawing.Size(23, 22)
        Me.SendToBackButton.Text = "Send To Back"
        '
        'BringForward
        '
        Me.BringForward.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.BringForward.Image = CType(resources.GetObject("BringForward.Image"), System.Drawing.Image)
        Me.BringForward.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.BringForward.Name = "BringForward"
        Me.BringForward.Size = New System.Drawing.Size(23, 22)
        Me.BringForward.Text = "Bring Forward"
        '
        'SendBackward
        '
        Me.SendBackward.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.SendBackward.Image = CType(resources.GetObject("SendBackward.Image"), System.Drawing.Image)
        Me.SendBackward.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SendBackward.Name = "SendBackward"
        Me.SendBackward.Size = New System.Drawing.Size(23, 22)
        Me.SendBackward.Text = "Send Backward"
        '
        'm_helpProvider
        '
        Me.m_helpProvider.HelpNamespace = "HTBasic Help.chm"
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 564)
        Me.Controls.Add(Me.Splitter2)
        Me.Controls.Add(Me.Splitter1)
        Me.Controls.Add(Me.m_MainWindow)
        Me.Controls.Add(Me.m_DockableToolboxContainer)
        Me.Controls.Add(Me.m_DockablePropertyContainer)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.m_ToolStrip)
        Me.Controls.Add(Me.m_MenuStrip)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.m_MenuStrip
        Me.Name = "MainForm"
        Me.Text = "Screen Builder"
        Me.m_MenuStrip.ResumeLayout(False)
        Me.m_MenuStrip.PerformLayout()
        Me.m_ToolStrip.ResumeLayout(False)
        Me.m_ToolStrip.PerformLayout()
        Me.m_DockableToolboxContainer.ResumeLayout(False)
        Me.m_DockableToolboxContainer.PerformLayout()
        Me.m_DockableToolstripDragBar.ResumeLayout(False)
        Me.m_DockableToolstripDragBar.PerformLayout()
        Me.m_DockablePropertyContainer.ResumeLayout(False)
        Me.m_DockablePropertyContainer.PerformLayout()
        Me.m_DockablePropertyDragBar.ResumeLayout(False)
        Me.m_DockablePropertyDragBar.PerformLayout()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents m_MenuStrip As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NewToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolStripSeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SaveToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveAsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EditToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UndoToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RedoToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents CutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PasteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SelectAllToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ContentsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents IndexToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SearchToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents m_ToolStrip As System.Windows.Forms.ToolStrip
    Friend WithEvents NewToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents OpenToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents SaveToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents CutToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents CopyToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents PasteToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolStripSeparator7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents HelpToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents m_DockableToolboxContainer As System.Windows.Forms.Panel
    Friend WithEvents Splitter1 As System.Windows.Forms.Splitter
    Friend WithEvents m_MainWindow As System.Windows.Forms.Panel
    Friend WithEvents Splitter2 As System.Windows.Forms.Splitter
    Friend WithEvents m_DockablePropertyContainer As System.Windows.Forms.Panel
    Friend WithEvents m_DockableToolstripDragBar As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripButton2 As System.Windows.Forms.ToolStripButton
    Friend WithEvents m_DockablePropertyDragBar As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripButton1 As System.Windows.Forms.ToolStripButton
    Friend WithEvents BpToolbox1 As ScreenBuilderDotNet.BPToolbox
    Friend WithEvents PropertyGrid1 As System.Windows.Forms.PropertyGrid
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents AlignLeft As System.Windows.Forms.ToolStripButton
    Friend WithEvents AlignCenter As System.Windows.Forms.ToolStripButton
    Friend WithEvents AlignRight As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents AlignTop As System.Windows.Forms.ToolStripButton
    Friend WithEvents AlignMiddle As System.Windows.Forms.ToolStripButton
    Friend WithEvents AlignBottom As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator9 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MakeSameWidth As System.Windows.Forms.ToolStripButton
    Friend WithEvents MakeSameHeight As System.Windows.Forms.ToolStripButton
    Friend WithEvents MakeSameSize As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator10 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents DistributeHorizontally As System.Windows.Forms.ToolStripButton
    Friend WithEvents IncreaseHorizontalSpacing As System.Windows.Forms.ToolStripButton
    Friend WithEvents DecreaseHorizontalSpacing As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator11 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents DistributeVertically As System.Windows.Forms.ToolStripButton
    Friend WithEvents IncreaseVerticalSpacing As System.Windows.Forms.ToolStripButton
    Friend WithEvents DecreaseVerticalSpacing As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator12 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents BringToFrontButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents SendToBackButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents BringForward As System.Windows.Forms.ToolStripButton
    Friend WithEvents SendBackward As System.Windows.Forms.ToolStripButton
    Friend WithEvents Delete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DeleteButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ViewToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolboxToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PropertiesWindowToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents m_currentWidgetCombo As System.Windows.Forms.ComboBox
    Friend WithEvents m_helpProvider As System.Windows.Forms.HelpProvider


End Class
