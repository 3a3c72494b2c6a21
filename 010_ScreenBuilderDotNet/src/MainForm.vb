' Hosts a form-design surface for editing screen files, with a toolbox and property grid that can
' be docked or floated around it. Menu and toolbar clicks go to PerformAction, which turns a
' command key into a standard designer command and runs it through the surface's menu command
' service. Property grid selection sets which of Cut, Copy and Paste are enabled and selects the
' matching entry in the widget combo box, and choosing an entry in the combo pushes that widget
' back to the grid and the surface. The ProjectModified flag drives the title's trailing asterisk
' and whether Save is enabled, and CheckForProjectModified asks the user to save before New, Open
' and closing. Every new or opened document replaces the whole DesignerForm instance through
' CreateNewForm.
Imports System.Drawing.Drawing2D
Imports System.ComponentModel.Design
Imports System.Drawing
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.IO
Imports System.ComponentModel.Design.Serialization

Imports System.ComponentModel.Design.ObjectSelectorEditor

Imports System.Reflection.Assembly
Imports ScreenBuilderDotNet.ControlExtenders

Public Class MainForm
    ''' <summary>
    ''' Prefix that UpdateTitle puts in front of the current file name.
    ''' </summary>
    Private m_appTitleName As String = "Screen Builder"

    ''' <summary>
    ''' Created in the constructor and used to attach, show and hide both dockable panels.
    ''' </summary>
    Dim m_dockExtender As DockExtender

    ''' <summary>
    ''' Defines a place holder class to contain widget information for the
    ''' selected widgets combo box.
    ''' </summary>
    Public class WidgetComboItem
        ''' <summary>
        ''' Widget shown by this combo entry; ToString returns its "Name" attribute, so that
        ''' attribute is the text the combo box displays.
        ''' </summary>
        Public widget As WidgetControl.IWidget
        Public Overrides Function ToString() As String
            return widget.Attribute("Name").ToString()
        End Function
    End Class
    
    ''' <summary>
    ''' Declared WithEvents so the Hidden and Shown handlers can keep the View menu check marks in
    ''' step with the floating panels.
    ''' </summary>
    Private WithEvents m_draggableTool As IFloaty
    Private WithEvents m_draggableProp As IFloaty
    ''' <summary>
    ''' Replaced as a whole by CreateNewForm, so handlers always read this field when they run
    ''' instead of keeping their own reference to the surface.
    ''' </summary>
    Private m_designerForm As DesignerForm

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' InitializeComponent must run first, because it creates m_MainWindow, PropertyGrid1,
        ' BpToolbox1 and the dock containers used below.
        m_dockExtender = New DockExtender(m_MainWindow)
        ' The designer gets the shared property grid and toolbox, so the new surface's selection
        ' and tool picks flow through these two controls.
        m_designerForm = New DesignerForm(PropertyGrid1, BpToolbox1)
        m_designerForm.Parent = m_MainWindow
        m_MainWindow.Controls.Add(m_designerForm)
        m_designerForm.Dock = DockStyle.Fill

        ' Each Attach call connects a container, its drag bar and its splitter, and returns the
        ' IFloaty whose Text, docking options and events are set up next.
        m_draggableTool = m_dockExtender.Attach(m_DockableToolboxContainer, m_DockableToolstripDragBar, Splitter1)
        m_draggableProp = m_dockExtender.Attach(m_DockablePropertyContainer, m_DockablePropertyDragBar, Splitter2)

        m_draggableTool.Text = "Toolbox"
        m_draggableTool.DockOnInside = false
        m_draggableTool.DockOnHostOnly = True

        m_draggableProp.Text = "Properties"
        m_draggableProp.DockOnInside = false
        m_draggableProp.DockOnHostOnly = True

        ' Nothing is selected yet, so Copy and Cut start disabled and Paste stays enabled.
        DisableCutCopyPaste(false)


        ' Only the Save button is disabled here; the menu item follows the ProjectModified setter
        ' the first time that flag is set.
        SaveToolStripButton.Enabled = False


        ' Must come after the designer exists, because UpdateTitle reads
        ' m_designerForm.CurrentFileName.
        UpdateTitle()
        ' Lets the form see key presses before the focused child control handles them.
        KeyPreview = True

    End Sub

    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Process command line args
        Dim appFileArg = ""
        ' Only the first argument is looked at, and only when it ends in ".scr" in any letter
        ' case; other arguments are ignored and the blank designer from the constructor stays.
        If My.Application.CommandLineArgs.Count > 0 Then
            Dim arg = My.Application.CommandLineArgs(0)
            If arg.EndsWith(".scr", StringComparison.CurrentCultureIgnoreCase) Then
                CreateNewForm(arg)
                ' Clears any change flagged while loading, and the setter also refreshes the title
                ' to show the loaded file.
                ProjectModified = False
            End If
        End If
    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        ScreenBuilderAboutBox.ShowDialog()
    End Sub

    Private Sub CopyToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyToolStripButton.Click, CopyToolStripMenuItem.Click
        ' The toolbar button and the menu item share one gate, the button's Enabled state, which
        ' the selection handler sets.
        If CanCopy() Then PerformAction("Copy")
    End Sub

    Private Sub CutToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CutToolStripButton.Click, CutToolStripMenuItem.Click
        If CanCut() Then PerformAction("Cut")
    End Sub


    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Close()
    End Sub

    Private Sub HelpToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HelpToolStripButton.Click

        ' The help file is looked up next to the executable; ShowHelp opens it at its table of
        ' contents.
        Dim path As String = Application.StartupPath + "\HTBasic Help.chm"
        Help.ShowHelp(Me, path, HelpNavigator.TableOfContents)

    End Sub


    Private Sub NewToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NewToolStripButton.Click, NewToolStripMenuItem.Click

        ' Cancel in the save prompt, or a save whose file dialog was dismissed, leaves the current
        ' document open.
        If (CheckForProjectModified() = DialogResult.Cancel) Then return
        ' The combo box and grid are emptied before the surface is replaced, so neither keeps
        ' widgets of the disposed surface.
        m_currentWidgetCombo.Items.Clear()
        PropertyGrid1.SelectedObject = Nothing
        CreateNewForm()
        ' A new document starts clean; the setter also disables Save and resets the title.
        ProjectModified = false

    End Sub

    ''' <summary>
    ''' Disposes the current designer and builds a new one in its place, empty when fileName is
    ''' empty and loaded from the file otherwise. For example, CreateNewForm() gives a blank
    ''' surface, while CreateNewForm("a.scr") passes the name to the constructor and then calls
    ''' LoadFile on it.
    ''' </summary>
    Private Sub CreateNewForm(Optional ByVal fileName As String = "")
        m_designerForm.Dispose()
        m_designerForm = Nothing
        If String.IsNullOrEmpty(fileName) Then
            m_designerForm = new DesignerForm(PropertyGrid1, BpToolbox1)
        Else
            m_designerForm = new DesignerForm(PropertyGrid1, BpToolbox1, fileName)
        End If
        ' Repeats the constructor's placement steps so the new designer fills the main window like
        ' the old one.
        m_designerForm.Parent = m_MainWindow
        m_MainWindow.Controls.Add(m_designerForm)
        m_designerForm.Dock = DockStyle.Fill

        If Not String.IsNullOrEmpty(fileName) Then
            m_designerForm.LoadFile(fileName)
        End If
    End Sub

    ''' <summary>
    ''' The save prompt comes before the file dialog, so changes are already saved or discarded if
    ''' the user then cancels the dialog; a cancelled dialog leaves fname empty and nothing changes.
    ''' </summary>
    Private Sub OpenToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OpenToolStripButton.Click, OpenToolStripMenuItem.Click
        Try
            If CheckForProjectModified() = DialogResult.Cancel Then
                return
            End If

            Dim openDlg As OpenFileDialog
            Dim fname As String = Nothing
            openDlg = New OpenFileDialog()
            openDlg.DefaultExt = ".scr"
            openDlg.Filter = "Screen Builder Files|*.scr"
            if openDlg.ShowDialog() = DialogResult.OK Then
                fname = openDlg.FileName
            End If

            if String.IsNullOrEmpty(fname) Then
                return
            End If

            CreateNewForm(fname)
            ProjectModified = False

        Catch ex As Exception
            ' Any exception while prompting, picking or loading is reported with this one generic
            ' message, and the designer is left in whatever state the failure reached.
            MessageBox.Show("Error in creating new host", "Shell Message", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub OptionsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub PasteToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PasteToolStripButton.Click, PasteToolStripMenuItem.Click

        If CanPaste() Then PerformAction("Paste")

    End Sub

    Private Sub PrintPreviewToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub PrintToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub


    ''' <summary>
    '''Causes a REDO action to be taken
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub RedoToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RedoToolStripMenuItem.Click
        ' Calls the surface's undo engine directly instead of going through PerformAction.
        m_designerForm.Surface.UndoEngineInstance.Redo()
    End Sub


    Private Sub SaveAsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveAsToolStripMenuItem.Click
        ' A cancelled file name dialog keeps the changes marked unsaved.
        If m_designerForm.Loader.SaveAs() Then ProjectModified = False
        ' The title is refreshed even when Save As is cancelled.
        UpdateTitle()
    End Sub

    Private Sub SaveToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveToolStripButton.Click, SaveToolStripMenuItem.Click
        ' The flag is only cleared when Save reports success; the ProjectModified setter then
        ' refreshes the title and disables Save.
        If m_designerForm.Loader.Save() Then ProjectModified = False

    End Sub

    Private Sub SelectAllToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelectAllToolStripMenuItem.Click
        PerformAction("SelectAll")
    End Sub

    ''' <summary>
    ''' Causes an UNDO action to be taken
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UndoToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UndoToolStripMenuItem.Click
        m_designerForm.Surface.UndoEngineInstance.Undo()
    End Sub


    Public Sub DoNew()
        ' Public entry point that runs the same path as the New menu item, including the save
        ' prompt.
        NewToolStripMenuItem_Click(Me, EventArgs.Empty)
    End Sub

    Private Sub DeleteButton_Click(sender As System.Object, e As System.EventArgs) Handles DeleteButton.Click, Delete.Click
        ' Goes through PerformAction, which deletes pull-down menus in a special way.
        PerformAction("Delete")
    End Sub

    ''' <summary>
    ''' Triggers commands to align selected widgets on left
    ''' </summary>
    ''' <param name="Sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub AlignLeft_Click(Sender As Object, e As EventArgs) Handles AlignLeft.Click

        ' Each layout handler below passes a fixed key to PerformAction; the key must match a Case
        ' there exactly, because a key with no Case does nothing.
        PerformAction("Lefts")

    End Sub

    Private Sub AlignCenter_Click(Sender As Object, e As EventArgs) Handles AlignCenter.Click
        ' "Centers" aligns horizontal centres, while "Middles" below aligns vertical centres.
        PerformAction("Centers")

    End Sub

    Private Sub AlignRight_Click(Sender As Object, e As EventArgs) Handles AlignRight.Click

        PerformAction("Rights")

    End Sub

    Private Sub AlignTop_Click(Sender As Object, e As EventArgs) Handles AlignTop.Click

        PerformAction("Tops")

    End Sub

    Private Sub AlignMiddle_Click(Sender As Object, e As EventArgs) Handles AlignMiddle.Click

        PerformAction("Middles")

    End Sub

    Private Sub AlignBottom_Click(Sender As Object, e As EventArgs) Handles AlignBottom.Click

        PerformAction("Bottoms")

    End Sub

    Private Sub MakeSameWidth_Click(Sender As Object, e As EventArgs) Handles MakeSameWidth.Click

        PerformAction("SizeWidth")

    End Sub

    Private Sub MakeSameHeight_Click(Sender As Object, e As EventArgs) Handles MakeSameHeight.Click

        PerformAction("SizeHeight")

    End Sub

    Private Sub MakeSameSize_Click(Sender As Object, e As EventArgs) Handles MakeSameSize.Click

        PerformAction("SameSize")

    End Sub

    Private Sub DistributeHorizontally_Click(Sender As Object, e As EventArgs) Handles DistributeHorizontally.Click

        ' The three horizontal and three vertical spacing commands act on the current multi-widget
        ' selection of the surface.
        PerformAction("HorzEqual")

    End Sub

    Private Sub IncreaseHorizontalSpacing_Click(Sender As Object, e As EventArgs) Handles IncreaseHorizontalSpacing.Click

        PerformAction("HorzIncrease")

    End Sub

    Private Sub DecreaseHorizontalSpacing_Click(Sender As Object, e As EventArgs) Handles DecreaseHorizontalSpacing.Click

        PerformAction("HorzDecrease")

    End Sub


    Private Sub DistributeVertically_Click(Sender As Object, e As EventArgs) Handles DistributeVertically.Click

        PerformAction("VertEqual")

    End Sub

    Private Sub IncreaseVerticalSpacing_Click(Sender As Object, e As EventArgs) Handles IncreaseVerticalSpacing.Click

        PerformAction("VertIncrease")

    End Sub

    Private Sub DecreaseVerticalSpacing_Click(Sender As Object, e As EventArgs) Handles DecreaseVerticalSpacing.Click

        PerformAction("VertDecrease")

    End Sub

    Private Sub BringToFront_Click(Sender As Object, e As EventArgs) Handles BringToFrontButton.Click

        ' The four z-order commands change the stacking order of the selected widgets on the
        ' surface.
        PerformAction("BringToFront")

    End Sub

    Private Sub SendToBack_Click(Sender As Object, e As EventArgs) Handles SendToBackButton.Click

        PerformAction("SendToBack")

    End Sub

    Private Sub BringForward_Click(Sender As Object, e As EventArgs) Handles BringForward.Click

        PerformAction("BringForward")

    End Sub

    Private Sub SendBackward_Click(Sender As Object, e As EventArgs) Handles SendBackward.Click

        PerformAction("SendBackward")

    End Sub

    Private Sub IndexToolStripMenuItem_Click(Sender As Object, e As EventArgs) Handles IndexToolStripMenuItem.Click
        Dim path As String = Application.StartupPath + "\HTBasic Help.chm"
        ' Opens the same help file as the Contents item, but at its index.
        Help.ShowHelp(Me, path, HelpNavigator.Index)
    End Sub

    Private Sub SearchToolStripMenuItem_Click(Sender As Object, e As EventArgs) Handles SearchToolStripMenuItem.Click
        Dim path As String = Application.StartupPath + "\HTBasic Help.chm"
        ' Opens the help file's search tab with "Screen Builder" as the search text.
        Help.ShowHelp(Me, path, HelpNavigator.Find, "Screen Builder")
    End Sub

    Private Sub ContentsToolStripMenuItem_Click(Sender As Object, e As EventArgs) Handles ContentsToolStripMenuItem.Click
        Dim path As String = Application.StartupPath + "\HTBasic Help.chm"
        Help.ShowHelp(Me, path, HelpNavigator.TableOfContents)
    End Sub

    ''' <summary>
    ''' Reports Delete and Backspace as input keys so they reach the form's key handling instead of
    ''' being taken by the framework; every other key is decided by the base class.
    ''' </summary>
    Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean

        If keyData = Keys.Delete OrElse _
                keyData = Keys.Back Then Return True
        Return MyBase.IsInputKey(keyData)

    End Function

    ''' <summary>
    ''' Maps a command key to a StandardCommands entry and runs it with GlobalInvoke on the
    ''' surface's IMenuCommandService. It does nothing when there is no designer or surface. For
    ''' example, "Lefts" runs AlignLeft on the current selection.
    ''' </summary>
    Public Sub PerformAction(ByVal text As String)

        If Not m_designerForm Is Nothing AndAlso Not m_designerForm.Surface Is Nothing Then

            Dim menuCommands As System.ComponentModel.Design.IMenuCommandService = m_designerForm.Surface.GetService(GetType(IMenuCommandService))

            ' This flag stays set only while the command runs; the Finally block clears it again,
            ' even when a command throws or the pull-down branch leaves through Exit Sub.
            m_designerForm.Surface.UserIntendedDeletion = True

            Try
                Select Case text

                    Case "Cut"
                        menuCommands.GlobalInvoke(StandardCommands.Cut)
                        Exit Select

                    Case "Copy"
                        menuCommands.GlobalInvoke(StandardCommands.Copy)
                        Exit Select

                    Case "Paste"
                        menuCommands.GlobalInvoke(StandardCommands.Paste)

                        Exit Select

                    Case "Undo"
                        menuCommands.GlobalInvoke(StandardCommands.Undo)
                        Exit Select

                    Case "Redo"
                        menuCommands.GlobalInvoke(StandardCommands.Redo)
                        Exit Select

                    Case "Delete"

                        ' The type check is exact, so only an object whose type is WPullDownMenu
                        ' itself takes this path, and subclasses use the normal Delete command.
                        if  m_designerForm.Surface.CurrentlySelectedObject.GetType() Is GetType(WPullDownMenu.WPullDownMenu)  Then
                            'dont know how to delete sub menus right now
                            Dim menu = TryCast(m_designerForm.Surface.CurrentlySelectedObject, WPullDownMenu.WPullDownMenu)
                            Dim indx As Integer
                            ' Items are destroyed from the last index to the first, so each index
                            ' still points at an item that has not yet been removed.
                            For indx = menu.DropDownItems.Count - 1 To 0 Step -1
                                m_designerForm.Surface.DesignerHost.DestroyComponent(menu.DropDownItems.Item(indx))
                            Next
                            menu.DropDownItems.Clear()
                            ' The menu's Owner is destroyed after its items; Exit Sub skips the
                            ' standard Delete, and the Finally block still runs.
                            m_designerForm.Surface.DesignerHost.DestroyComponent(menu.Owner)
                            Exit Sub
                        End If

                        menuCommands.GlobalInvoke(StandardCommands.Delete)
                        Exit Select

                    ' Accepts both spellings of the select-all key.
                    Case "Select All", "SelectAll"

                        menuCommands.GlobalInvoke(StandardCommands.SelectAll)
                        Exit Select

                    Case "Lefts"

                        menuCommands.GlobalInvoke(StandardCommands.AlignLeft)
                        Exit Select

                    Case "Centers"

                        menuCommands.GlobalInvoke(StandardCommands.AlignHorizontalCenters)
                        Exit Select

                    Case "Rights"

                        menuCommands.GlobalInvoke(StandardCommands.AlignRight)
                        Exit Select

                    Case "Tops"

                        menuCommands.GlobalInvoke(StandardCommands.AlignTop)
                        Exit Select

                    Case "Middles"

                        menuCommands.GlobalInvoke(StandardCommands.AlignVerticalCenters)
                        Exit Select

                    Case "Bottoms"

                        menuCommands.GlobalInvoke(StandardCommands.AlignBottom)
                        Exit Select

                    Case "HorzEqual"

                        menuCommands.GlobalInvoke(StandardCommands.HorizSpaceMakeEqual)
                        Exit Select

                    Case "HorzIncrease"

                        menuCommands.GlobalInvoke(StandardCommands.HorizSpaceIncrease)
                        Exit Select

                    Case "HorzDecrease"

                        menuCommands.GlobalInvoke(StandardCommands.HorizSpaceDecrease)
                        Exit Select

                    Case "VertEqual"

                        menuCommands.GlobalInvoke(StandardCommands.VertSpaceMakeEqual)
                        Exit Select

                    Case "VertIncrease"

                        menuCommands.GlobalInvoke(StandardCommands.VertSpaceIncrease)
                        Exit Select

                    Case "VertDecrease"

                        menuCommands.GlobalInvoke(StandardCommands.VertSpaceDecrease)
                        Exit Select

                    Case "BringToFront"

                        menuCommands.GlobalInvoke(StandardCommands.BringToFront)
                        Exit Select

                    Case "SendToBack"

                        menuCommands.GlobalInvoke(StandardCommands.SendToBack)
                        Exit Select

                    Case "BringForward"

                        menuCommands.GlobalInvoke(StandardCommands.BringForward)
                        Exit Select

                    Case "SendBackward"

                        menuCommands.GlobalInvoke(StandardCommands.SendBackward)
                        Exit Select

                    Case "SizeWidth"

                        menuCommands.GlobalInvoke(StandardCommands.SizeToControlWidth)
                        Exit Select

                    Case "SizeHeight"

                        menuCommands.GlobalInvoke(StandardCommands.SizeToControlHeight)
                        Exit Select

                    Case "SameSize"

                        menuCommands.GlobalInvoke(StandardCommands.SizeToControl)
                        Exit Select

                    Case "SizeGrid"

                        menuCommands.GlobalInvoke(StandardCommands.SizeToGrid)
                        Exit Select

                    Case "ShowGrid"

                        menuCommands.GlobalInvoke(StandardCommands.ShowGrid)
                        Exit Select

                    Case "CenterHorz"

                        menuCommands.GlobalInvoke(StandardCommands.CenterHorizontally)
                        Exit Select

                    Case "CenterVert"

                        menuCommands.GlobalInvoke(StandardCommands.CenterVertically)
                        Exit Select
                End Select

            Catch ex As Exception
            Finally
                m_designerForm.Surface.UserIntendedDeletion = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' This procedure will correct the action of the designer when the control itself is selected
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub PropertyGrid1_SelectedObjectsChanged(sender As Object, e As EventArgs) Handles PropertyGrid1.SelectedObjectsChanged

        If m_designerForm Is Nothing OrElse m_designerForm.Surface Is Nothing OrElse m_designerForm.Surface.DesignForm Is Nothing Then Exit Sub

        ' When the form being designed is selected, the grid is cleared so its own properties are
        ' not edited, and Cut, Copy and Paste are all disabled.
        If Not PropertyGrid1.SelectedObject Is Nothing AndAlso PropertyGrid1.SelectedObject Is m_designerForm.Surface.DesignForm Then
            PropertyGrid1.SelectedObject = Nothing
            DisableCutCopyPaste(true)

        ElseIf Not PropertyGrid1.SelectedObject Is Nothing AndAlso PropertyGrid1.SelectedObject.GetType() Is GetType(WPanel.WPanel) Then
            Dim wp = CType(PropertyGrid1.SelectedObject, WPanel.WPanel)
            DisableCutCopyPaste(false)
            SetSelectedObjectInWidgetCombo(wp)

        ElseIf Not PropertyGrid1.SelectedObject Is Nothing Then
            ' TryCast gives Nothing for an object that is not an IWidget, and the combo selection
            ' is then cleared.
            Dim widget = TryCast(PropertyGrid1.SelectedObject, WidgetControl.IWidget)
            SetSelectedObjectInWidgetCombo(widget)
            ' Level-0 widgets get all three clipboard commands disabled; every other widget gets
            ' all three enabled.
            If WidgetControl.WidgetSharedLibrary.IsLevel0Widget(widget) Then
                DisableCutCopyPaste(true)
            Else
                EnableCutCopyPaste
            End If

        Else
            ' With nothing selected, nothing can be pasted into or copied, and the combo box shows
            ' no entry.
            DisableCutCopyPaste(true)
            SetSelectedObjectInWidgetCombo(Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Finds the entry by reference and selects the first match; if the widget is not in the list,
    ''' the combo box keeps its current selection, and Nothing clears it.
    ''' </summary>
    Private Sub SetSelectedObjectInWidgetCombo( widget As WidgetControl.IWidget)
        If widget IsNot Nothing Then
            For Each item As WidgetComboItem In m_currentWidgetCombo.Items
                If item.widget Is widget Then
                    ' Found the provided widget so select it in the combo box
                    m_currentWidgetCombo.SelectedItem = item
                    Return
                End If
            Next
        Else
            m_currentWidgetCombo.SelectedItem = Nothing
        End If
    End Sub

    Private Sub DisableCutCopyPaste(includePaste As boolean)

        ' Copy and Cut are always disabled here; includePaste only decides whether Paste is
        ' disabled too.
        If includePaste Then pasteToolStripButton.Enabled = False Else pasteToolStripButton.Enabled = True

        copyToolStripButton.Enabled = False
        cutToolStripButton.Enabled = False
    End Sub

    Private Sub EnableCutCopyPaste()

        pasteToolStripButton.Enabled = True
        copyToolStripButton.Enabled = True
        cutToolStripButton.Enabled = True
    End Sub

    ''' <summary>
    ''' Rebuilds the combo box from the loader's widget list, in the order GetWidgets returns them,
    ''' and drops any previous selection along with the old entries.
    ''' </summary>
    Public Sub PopulateWidgetDropdown()
        If m_designerForm IsNot Nothing Then
            m_currentWidgetCombo.Items.Clear()
            For Each wid As WidgetControl.IWidget In m_designerForm.Loader.GetWidgets()
                dim item = New WidgetComboItem()
                item.Widget = wid
                m_currentWidgetCombo.Items.Add(item)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Changes the current widget selection when the combo box selection changes
    ''' </summary>
    Public Sub m_currentWidgetCombo_SelectedValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_currentWidgetCombo.SelectedValueChanged
        ' Skips any change made while the surface reports an internal selection change, so a
        ' selection the surface is making itself is not sent back to it.
        If m_designerForm isNot Nothing AndAlso Not m_designerForm.Surface.InternalSelectionChangeOccurring  Then
            Dim item As WidgetComboItem = TryCast(m_currentWidgetCombo.SelectedItem, WidgetComboItem)
            If item IsNot Nothing Then
                PropertyGrid1.SelectedObject = item.widget
                ' Menu sub-items are shown in the property grid but are not made the surface's
                ' current selection.
                If Not m_designerForm.Surface.IsMenuSubItem(item.widget) Then
                    m_designerForm.Surface.CurrentlySelectedObject = item.widget
                End If
            End If
        End If
    End Sub

#Region "Dockable Toolbox"

    Private Sub m_DockableToolboxContainer_VisibleChanged(sender As Object, e As EventArgs) Handles m_DockableToolboxContainer.VisibleChanged
        ' This handler and the Hidden and Shown handlers below all set the menu check mark from
        ' the container's actual visibility, whatever caused the change.
        toolboxToolStripMenuItem.Checked = m_DockableToolboxContainer.Visible
    End Sub

    Private Sub m_draggableTool_Hidden(sender As Object, e As EventArgs) Handles m_draggableTool.Hidden
        toolboxToolStripMenuItem.Checked = m_DockableToolboxContainer.Visible
    End Sub

    Private Sub m_draggableTool_Shown(sender As Object, e As EventArgs) Handles m_draggableTool.Shown
        toolboxToolStripMenuItem.Checked = m_DockableToolboxContainer.Visible
    End Sub

    Private Sub ToolboxToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ToolboxToolStripMenuItem.Click
        ' Acts on the check state the item has when this handler runs: checked shows the toolbox
        ' if it is hidden, and unchecked hides it if it is visible, so no panel is shown or hidden
        ' twice.
        If toolboxToolStripMenuItem.Checked Then
            If Not m_DockableToolboxContainer.Visible Then
                m_dockExtender.Show(m_DockableToolboxContainer)
            End If
        Else
            If m_DockableToolboxContainer.Visible Then
                m_dockExtender.Hide(m_DockableToolboxContainer)
            End If
        End If
    End Sub

#End Region

#Region "Dockable Properties"

    Private Sub m_DockablePropertyContainer_VisibleChanged(sender As Object, e As EventArgs) Handles m_DockablePropertyContainer.VisibleChanged
        propertiesWindowToolStripMenuItem.Checked = m_DockablePropertyContainer.Visible
    End Sub

    Private Sub m_draggableProp_Hidden(sender As Object, e As EventArgs) Handles m_draggableProp.Hidden
        propertiesWindowToolStripMenuItem.Checked = m_DockablePropertyContainer.Visible
    End Sub

    Private Sub m_draggableProp_Shown(sender As Object, e As EventArgs) Handles m_draggableProp.Shown
        propertiesWindowToolStripMenuItem.Checked = m_DockablePropertyContainer.Visible
    End Sub

    Private Sub PropertiesWindowToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PropertiesWindowToolStripMenuItem.Click
        ' Same rule as the toolbox item: the check state decides the target, and the visibility
        ' test stops a repeated show or hide.
        If propertiesWindowToolStripMenuItem.Checked Then
            If Not m_DockablePropertyContainer.Visible Then
                m_dockExtender.Show(m_DockablePropertyContainer)
            End If
        Else
            If m_DockablePropertyContainer.Visible Then
                m_dockExtender.Hide(m_DockablePropertyContainer)
            End If
        End If

    End Sub

#End Region

    Private Function CanCopy() As Boolean
        ' The toolbar buttons are the one record of whether each clipboard command is allowed; the
        ' selection handler sets them, and these checks only read them.
        Return CopyToolStripButton.Enabled
    End Function

    Private Function CanPaste() As Boolean
        Return PasteToolStripButton.Enabled
    End Function

    Private Function CanCut() As Boolean
        Return CutToolStripButton.Enabled
    End Function

#Region " Project Flag "

    ''' <summary>
    ''' Backing store for ProjectModified; read it through the property so the title and Save
    ''' controls stay in step.
    ''' </summary>
    Private m_projectModified As Boolean = False
    Public Property ProjectModified() As Boolean
        Get
            Return Me.m_projectModified
        End Get
        Set(ByVal Value As Boolean)
            ' Every set refreshes the title and sets both Save controls, even when the value has
            ' not changed.
            Me.m_projectModified = Value

            Me.UpdateTitle()

            If Me.m_projectModified Then
                ' Enables the Save button and menu item
                SaveToolStripButton.Enabled = True
                saveToolStripMenuItem.Enabled = true
            Else
                ' Disables the Save button and menu item
                saveToolStripButton.Enabled = false
                saveToolStripMenuItem.Enabled = false
            End If
        End Set
    End Property

#End Region

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Cancel from the prompt, or a save whose dialog was dismissed, keeps the window open.
        If CheckForProjectModified() = DialogResult.Cancel Then e.Cancel = True
    End Sub

    ''' <summary>
    ''' Returns None when nothing was modified, Yes after a successful save, No after discarding,
    ''' and Cancel when the user cancels or the save fails. For example, if the user answers Yes and
    ''' then cancels the file dialog, Save returns False, Cancel is returned, and the flag stays
    ''' True.
    ''' </summary>
    Private Function CheckForProjectModified() As DialogResult
        Dim response = DialogResult.None
        If ProjectModified Then
            response = MessageBox.Show("Do you want to save changes?", "BPlus Screen Builder", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            if response = DialogResult.Yes Then
                    ' A cancelled file name dialog counts as Cancel.
                    If Not m_designerForm.Loader.Save() Then Return DialogResult.Cancel
                    ProjectModified = false
            Elseif response = DialogResult.No Then
                        ProjectModified = false
            End If
        End If
        return response
    End Function

    Private Sub UpdateTitle()
        ' Builds "Screen Builder - " plus the designer's current file name, then adds "*" while
        ' changes are unsaved. For example, a modified a.scr shows as "Screen Builder - a.scr*".
        Text = m_appTitleName & " - " & m_designerForm.CurrentFileName()
        If ProjectModified Then
            Text &= "*"
        End If
    End Sub

End Class
