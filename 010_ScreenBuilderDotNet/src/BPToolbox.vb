' Provides the Screen Builder's widget toolbox: a list view control that also serves as the
' designer's IToolboxService. Widget types are found by scanning the application folder for
' *.widget.dll assemblies, keyed by each type's shared WidgetName, turned into ToolItem entries
' and then into ToolboxItem objects shown in the list with their bitmaps. Double-click, Enter,
' drag and the right-click menu hand the chosen ToolboxItem to the root designer's IToolboxUser,
' after WillParentSupport checks it against the current selection and the HostSurface's selected
' object is adjusted. MenuToolboxItem and ChildMenuToolboxItem build pull-down menus and their
' entries in place of the default component creation.
Imports System.Drawing.Design
Imports System.ComponentModel.Design
Imports system.drawing
Imports System.Reflection
Imports System.IO
Imports System.Windows.Forms
Imports System.Collections.Generic

''' <summary>
'''  The Following is the Toolbox for Screen Builder
''' </summary>
Public Class BPToolbox
    Inherits UserControl
    Implements IToolboxService
    Private m_components As System.ComponentModel.Container
    Private m_filePath As String
    Private m_designerHost As IDesignerHost
    Private m_selectedIndex As Integer = 0
    Private m_items As List(Of ToolItem)
    ''' <summary>
    ''' The list shows one entry per discovered widget. Each entry's Tag carries the ToolboxItem
    ''' that double-click, Enter, drag, the context menu and GetSelectedToolboxItem read back.
    ''' </summary>
    Private WithEvents m_listView As New ListView
    Private WithEvents m_addWidgetMenuItem As New MenuItem("Add To Current Widget")
    Private WithEvents m_addLevelZeroMenuItem As New MenuItem("Add As Level Zero Widget")
    Private WithEvents m_contextMenu As New ContextMenu
    Private m_imageList As New ImageList
    ''' <summary>
    ''' Restarted on every GiveFeedback during a drag. It fires only after 100 ms without feedback,
    ''' which is how the end of a toolbox drag is detected.
    ''' </summary>
    Private WithEvents m_timer As Timer
    ''' <summary>
    ''' Maps each widget's WidgetName to its type. The OrdinalIgnoreCase comparer makes lookups and
    ''' duplicate checks ignore letter case. The dictionary is only ever added to, so it keeps
    ''' earlier entries across repeated setups.
    ''' </summary>
    Private m_controlToolTypes As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Supplies CurrentlySelectedObject, DesignForm and ToolboxDragDropType, and is set through
    ''' SetHost. The add handlers test it for Nothing before use.
    ''' </summary>
    Private m_hostSurface As HostSurface
    Private m_suppressfocusLost As Boolean = False
    ''' <summary>
    ''' Only wires the list view to the shared image list and prepares a stopped timer. The list
    ''' stays empty and Items stays Nothing until InitializeToolbox runs, either directly or through
    ''' the FilePath setter.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.Controls.Add(m_listView)
        m_listView.Dock = DockStyle.Fill
        m_listView.SmallImageList = m_imageList
        m_listView.LargeImageList = m_imageList
        m_timer = New Timer
        m_timer.Interval = 100
        m_timer.Stop()
    End Sub
    ''' <summary>
    ''' Order matters: FindTools fills ControlToolTypes, PopulateToolboxItems reads that dictionary
    ''' into Items, and UpdateToolboxItems builds list entries from Items, so each step depends on
    ''' the one before it.
    ''' </summary>
    Public Sub InitializeToolbox()
        'inital tool box setup
        FindTools()
        Items = PopulateToolboxItems()
        UpdateToolboxItems()
        PopulateContextMenu()
    End Sub
    Private Sub PopulateContextMenu()
        m_contextMenu.MenuItems.Add(m_addWidgetMenuItem)
        m_contextMenu.MenuItems.Add(m_addLevelZeroMenuItem)
    End Sub
    ''' <summary>
    ''' poplates a list of TooItem items
    ''' </summary>
    Private Function PopulateToolboxItems() As List(Of ToolItem)
        ' Copies each dictionary entry into a ToolItem holding its name and type, except the one
        ' keyed SYSTEM, which gets no toolbox entry. The result replaces Items as a whole.
        Dim toolboxItems As New List(Of ToolItem)
        For Each toolname As String In Me.ControlToolTypes.Keys
            If toolname <> "SYSTEM" Then
                Dim tempToolItem As New ToolItem
                tempToolItem.Type = ControlToolTypes(toolname)
                tempToolItem.Name = toolname
                toolboxItems.Add(tempToolItem)
            End If
        Next
        Return toolboxItems
    End Function
    ''' <summary>
    ''' GiveFeedback and the timer write ToolboxDragDropType to this surface, so it has to be set
    ''' before any drag from the list starts.
    ''' </summary>
    Public Sub SetHost(ByVal surface As HostSurface)
        m_hostSurface = surface
    End Sub
    Public ReadOnly Property ControlToolTypes() As Dictionary(Of String, Type)
        Get
            Return m_controlToolTypes
        End Get
    End Property
    ''' <summary>
    ''' The host whose root designer receives picked tools. While it is Nothing, double-click and
    ''' Enter do nothing, and the context menu hides Add To Current Widget.
    ''' </summary>
    Public Property DesignerHost() As IDesignerHost
        Get
            Return m_designerHost
        End Get
        Set(ByVal Value As IDesignerHost)
            m_designerHost = Value
        End Set
    End Property
    Public Property Items() As List(Of ToolItem)
        Get
            Return m_items
        End Get
        Set(ByVal value As List(Of ToolItem))
            m_items = value
        End Set
    End Property
    Public Property FilePath() As String
        Get
            Return m_filePath
        End Get
        Set(ByVal Value As String)
            ' FindTools does not read the stored path; it scans the application's base directory.
            ' Setting this property is what starts that scan.
            m_filePath = Value
            ' Every set reruns the whole setup. FindTools adds into the same dictionary each time,
            ' so names that are already present are skipped.
            InitializeToolbox()
        End Set
    End Property
    ''' <summary>
    ''' Adds the selected tool to the current widget. The block below decides where it lands: a
    ''' ContainedForm whose first control is a WPanel counts as that panel, and a selected
    ''' WPullDownMenu is left as the target. A selected WPanel is used directly, and anything else
    ''' moves the surface's selection to DesignForm so the tool goes in at level zero.
    ''' </summary>
    Private Sub m_ListView_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_listView.DoubleClick
        If DesignerHost Is Nothing = False AndAlso m_listView.SelectedItems(0) Is Nothing = False Then
            ' The host is looked up as a service of DesignerHost. Its root component's designer
            ' must implement IToolboxUser for anything to be added.
            Dim ihost As IDesignerHost = TryCast(DesignerHost.GetService(GetType(IDesignerHost)), IDesignerHost)
            Dim tbu As IToolboxUser = TryCast(ihost.GetDesigner(ihost.RootComponent), IToolboxUser)
            Dim tempPanel As WPanel.WPanel = Nothing
            If Not m_hostSurface Is Nothing Then
                Dim widget As Object = m_hostSurface.CurrentlySelectedObject
                Dim form As WidgetControl.ContainedForm = TryCast(widget, WidgetControl.ContainedForm)
                If Not form Is Nothing AndAlso form.Controls.Count > 0 AndAlso form.Controls(0).GetType Is GetType(WPanel.WPanel) Then
                    tempPanel = TryCast(form.Controls(0), WPanel.WPanel)

                    'CASE ADD MENU TO running FORM
                ElseIf widget IsNot Nothing AndAlso (widget.GetType Is GetType(WPullDownMenu.WPullDownMenu)) Then
                    ' Skips the panel lookup, so tempPanel stays Nothing. A WSeparator picked
                    ' while a pull-down menu is selected is therefore refused by
                    ' WillParentSupport.
                    GoTo SkipNoPush
                Else
                    tempPanel = TryCast(widget, WPanel.WPanel)
                    If tempPanel Is Nothing Then m_hostSurface.CurrentlySelectedObject = m_hostSurface.DesignForm
                End If
            End If
SkipNoPush:
            If Not tbu Is Nothing Then
                Dim selecteditem As ToolboxItem = TryCast(m_listView.SelectedItems(0).Tag, ToolboxItem)
                If selecteditem IsNot Nothing Then
                    ' The third argument tells WillParentSupport whether a panel was found above;
                    ' only a WSeparator is affected by it.
                    If WillParentSupport(selecteditem, ihost, Not tempPanel Is Nothing) Then
                        tbu.ToolPicked(selecteditem)
                    Else
                        System.Windows.Forms.MessageBox.Show("The selected widget does not support this child type and this type cannot be added as a level zero widget.", "Cannot Add Widget", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                End If
                ' Cleared whether or not the add went ahead, leaving no tool selected afterwards.
                m_listView.SelectedItems.Clear()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Decides from the selection service's primary selection whether the tool may be added there.
    ''' For example, picking a WMenuButton (a ChildMenuToolboxItem whose TypeName contains Menu)
    ''' while a WPanel is selected fails the second test and returns False. The same pick with a
    ''' WPullDownMenu selected returns True.
    ''' </summary>
    Public Function WillParentSupport(ByVal tbi As ToolboxItem, ByVal host As IDesignerHost, ByVal typeIsPanel As Boolean) As Boolean
        Dim sel As ISelectionService = DirectCast(host.GetService(GetType(ISelectionService)), ISelectionService)
        If sel IsNot Nothing Then
            Dim parent As Control = TryCast(sel.PrimarySelection, Control)
            If parent IsNot Nothing Then
                'parent is a not a menu but child tyoe mnenu
                ' A pull-down menu goes on a panel, selected itself or through its window.
                If tbi.GetType().FullName = "ScreenBuilderDotNet.MenuToolboxItem" AndAlso parent.GetType IsNot GetType(WidgetControl.ContainedForm) AndAlso parent.GetType IsNot GetType(WPanel.WPanel) Then
                    Return False
                End If
                'parent is not pulldown but child type is menu
                If tbi.TypeName.Contains("Menu") AndAlso tbi.TypeName <> "WPullDownMenu.WPullDownMenu" AndAlso parent.GetType IsNot GetType(WPullDownMenu.WPullDownMenu) Then
                    Return False
                End If
                'parent is running form
                If tbi.TypeName = "WSeparator.WSeparator" Then
                    'if type is not panel we want to try to pop it into panel
                    'if it is a panel then skip
                    Return typeIsPanel
                End If
            Else
                ' A selection that is not a Control may be a WPullDownMenu. The listed menu types
                ' are accepted, and any other type also falls through to the final True.
                Dim pdm As WPullDownMenu.WPullDownMenu = TryCast(sel.PrimarySelection, WPullDownMenu.WPullDownMenu)
                If pdm IsNot Nothing Then
                    Select Case tbi.TypeName
                        Case "WPullDownMenu.WPullDownMenu", "WMenuButton", "WMenuToggle", "WMenuSeparator"
                            Return True
                        Case Else

                    End Select
                End If
            End If
        End If
        ' Every case not refused above is allowed, including when there is no selection service or
        ' no primary selection.
        Return True
    End Function
    ''' <summary>
    ''' Starts a copy drag carrying the ToolboxItem from the entry's Tag. DoDragDrop returns only
    ''' when the drop ends, so the selection is cleared afterwards. Any exception, such as having no
    ''' selected entry, is swallowed and no drag happens.
    ''' </summary>
    Private Sub m_listView_ItemDrag(ByVal sender As Object, ByVal e As ItemDragEventArgs) Handles m_listView.ItemDrag
        Try
            m_listView.DoDragDrop(m_listView.SelectedItems(0).Tag, DragDropEffects.Copy)
            m_listView.SelectedItems.Clear()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' GiveFeedback repeats throughout a drag. Each call marks the surface as Dragging and restarts
    ''' the 100 ms timer, so the flag stays Dragging while feedback keeps coming; for example,
    ''' feedback every 20 ms keeps resetting the timer and it never ticks.
    ''' </summary>
    Private Sub m_listView_GiveFeedback(ByVal sender As Object, ByVal e As System.Windows.Forms.GiveFeedbackEventArgs) Handles m_listView.GiveFeedback
        m_timer.Stop()
        m_hostSurface.ToolboxDragDropType = "Dragging"
        m_timer.Start()
    End Sub
    ''' <summary>
    ''' Runs once 100 ms pass with no feedback, which is taken as the end of the drag, and resets
    ''' the flag to None. Stopping first makes each start a one-shot.
    ''' </summary>
    Private Sub m_timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_timer.Tick
        m_timer.Stop()
        m_hostSurface.ToolboxDragDropType = "None"
    End Sub
    ''' <summary>
    ''' handles Keydown event for the tool box
    ''' used by windows standards mostly adding widgets to host surface
    ''' </summary>
    ''' <param name="sender">ListView</param>
    Private Sub m_ListView_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles m_listView.KeyDown
        ' Enter picks the selected tool directly. Unlike double-click, there is no
        ' WillParentSupport check and the surface's selected object is not changed. A Tag that is
        ' not a ToolboxItem is passed on as Nothing.
        If e.KeyCode = Keys.Enter AndAlso DesignerHost Is Nothing = False AndAlso m_listView.SelectedItems.Count > 0 Then
            Dim tbu As IToolboxUser = TryCast(DesignerHost.GetDesigner(DesignerHost.RootComponent), IToolboxUser)
            If Not tbu Is Nothing Then
                tbu.ToolPicked(TryCast(m_listView.SelectedItems(0).Tag, ToolboxItem))
                m_listView.SelectedItems.Clear()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Right-click selects only the entry under the pointer and opens the menu there. A right-click
    ''' on empty space just clears the selection.
    ''' </summary>
    Private Sub m_listView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_listView.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Right Then
            m_listView.SelectedItems.Clear()
            Dim item As ListViewItem = m_listView.GetItemAt(e.X, e.Y)
            If item Is Nothing = False Then
                ' Stops LostFocus, which fires when the popup opens, from clearing the item the
                ' menu acts on. It goes back to False when the menu closes.
                m_suppressfocusLost = True
                ' Adding to a current widget needs a designer host, so the entry is hidden without
                ' one. Add As Level Zero Widget stays visible and calls MainForm.DoNew in that
                ' case.
                m_addWidgetMenuItem.Visible = Not (DesignerHost Is Nothing)
                item.Selected = True
                'show menu context
                m_contextMenu.Show(m_listView, e.Location)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Collapse fires when the menu closes, whether or not an entry was chosen, and ends the
    ''' suppression set on right-click.
    ''' </summary>
    Private Sub m_contextMenu_Collapse(ByVal sender As Object, ByVal e As EventArgs) Handles m_contextMenu.Collapse
        m_suppressfocusLost = False
    End Sub
    ''' <summary>
    ''' Leaving the list drops its selection, so GetSelectedToolboxItem returns Nothing once focus
    ''' moves away. The context menu suspends this while it is open.
    ''' </summary>
    Private Sub m_listView_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles m_listView.LostFocus
        If Not m_suppressfocusLost Then
            m_listView.SelectedItems.Clear()
        End If
    End Sub
    Private Sub m_addWidgetMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_addWidgetMenuItem.Click
        ' The right-clicked item goes into the selected widget as on a double-click, once the
        ' right-click has ended: Mono's list selects the item again after the menu closes, and a
        ' tool left selected is placed again by the next click on the design form.
        BeginInvoke(New EventHandler(AddressOf m_ListView_DoubleClick), sender, e)
        ' Reset here as well as on Collapse, so a later focus loss clears the selection again.
        m_suppressfocusLost = False
    End Sub
    Private Sub m_addLevelZeroMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_addLevelZeroMenuItem.Click
        ' The code below reads DesignerHost without checking it again, so this relies on DoNew
        ' leaving a host set.
        If DesignerHost Is Nothing Then MainForm.DoNew()
        'This needs to add the selected widget to level zero
        If m_listView.SelectedItems.Count > 0 AndAlso m_listView.SelectedItems(0) Is Nothing = False Then
            Dim ihost As IDesignerHost = TryCast(DesignerHost.GetService(GetType(IDesignerHost)), IDesignerHost)
            Dim tbu As IToolboxUser = TryCast(ihost.GetDesigner(ihost.RootComponent), IToolboxUser)
            If Not tbu Is Nothing Then
                ' At level zero the widget gets its own window, whatever is selected.
                If Not m_hostSurface Is Nothing Then m_hostSurface.CurrentlySelectedObject = m_hostSurface.DesignForm
                tbu.ToolPicked(TryCast(m_listView.SelectedItems(0).Tag, ToolboxItem))
                m_listView.SelectedItems.Clear()
                If Not m_hostSurface Is Nothing Then
                    ' Read back after ToolPicked: whatever control the surface then reports as
                    ' selected is docked Fill. If DesignForm is still selected at that point, it
                    ' is the form that gets docked.
                    Dim widget As Control = TryCast(m_hostSurface.CurrentlySelectedObject, Control)
                    If Not widget Is Nothing Then widget.Dock = DockStyle.Fill
                End If
            End If
            ' Cleared once the right-click has ended: Mono's list selects the item again after the
            ' menu closes, and the next click on the design form places a tool left selected.
            BeginInvoke(New MethodInvoker(AddressOf m_listView.SelectedItems.Clear))
            m_suppressfocusLost = False
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the list from Items each time. Type names pick the ToolboxItem class: the type
    ''' named WPullDownMenu gets a MenuToolboxItem, and any other type whose name contains Menu,
    ''' such as WMenuButton, gets a ChildMenuToolboxItem. All remaining types get a plain
    ''' ToolboxItem for their type.
    ''' </summary>
    Private Sub UpdateToolboxItems()
        m_listView.Items.Clear()
        m_imageList.Images.Clear()
        Dim itm As ListViewItem = Nothing
        For Each item As ToolItem In Items
            Dim tb As ToolboxItem = New ToolboxItem(item.Type)
            If item.Type.Name = "WPullDownMenu" Then
                tb = New MenuToolboxItem
            ElseIf item.Type.Name.Contains("Menu") Then
                tb = New ChildMenuToolboxItem(item.Type)
            End If
            ' The display name comes from WidgetName, not from the type name, and it also serves
            ' as the image key below.
            tb.DisplayName = item.Name

            ' Reads the type's ToolboxBitmap attribute through TypeDescriptor. Its GetImage loads
            ' the picture that the attribute names for that type.
            Dim bitmapAttribute As ToolboxBitmapAttribute = TryCast(System.ComponentModel.TypeDescriptor.GetAttributes(item.Type)(GetType(ToolboxBitmapAttribute)), ToolboxBitmapAttribute)
            If bitmapAttribute Is Nothing = False Then
                tb.Bitmap = CType(bitmapAttribute.GetImage(item.Type), Bitmap)
            End If
            ' A type with no toolbox bitmap (Mono finds none) gets a blank one.
            If tb.Bitmap Is Nothing Then tb.Bitmap = New Bitmap(16, 16)

            itm = New ListViewItem(tb.DisplayName)
            ' Each image is stored under the display name, and the entry points at it by ImageKey.
            ' This keeps entries and pictures matched, since both collections are rebuilt together
            ' from empty.
            m_imageList.Images.Add(tb.DisplayName, tb.Bitmap)
            itm.ImageKey = tb.DisplayName
            itm.Tag = tb

            m_listView.Items.Add(itm)
        Next
    End Sub
    ''' <summary>
    ''' Looks for widget assemblies in the application base directory by the pattern *.widget.dll,
    ''' and loads each by its file name without the .dll extension: a file Foo.widget.dll is loaded
    ''' as Foo.widget. A failure with one file is swallowed and the scan moves on. Errors in listing
    ''' the folder itself end the scan quietly through the catches at the bottom.
    ''' </summary>
    Private Sub FindTools()
        Try
            ' The folder Assembly.Load probes below (the exe's folder when the program runs).
            Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
            Dim tempName As String = String.Empty
            Dim tempAssembly As Assembly
            For Each fi As FileInfo In dir.GetFiles("*.widget.dll")
                Try
                    tempAssembly = Assembly.Load(System.IO.Path.GetFileNameWithoutExtension(fi.Name))
                    If Not tempAssembly Is Nothing Then
                        Dim method As MethodInfo
                        For Each t As System.Type In tempAssembly.GetTypes
                            'If the type doesn't implement IWidget then we can't support it!
                            If Not t.GetInterface("IWidget") Is Nothing Then
                                ' The getter is invoked with no target, so WidgetName has to be a
                                ' Shared property. An instance getter throws, and that assembly's
                                ' remaining types are skipped. A type without the getter is skipped.
                                method = t.GetMethod("get_WidgetName")
                                If Not method Is Nothing Then
                                    ' A getter that returns Nothing gives a key of Nothing, which
                                    ' the dictionary rejects with an exception. That ends the scan
                                    ' of that assembly like any other failure.
                                    tempName = CType(method.Invoke(Nothing, Nothing), String)
                                    ' Keys compare case-insensitively, so "Button" and "BUTTON"
                                    ' collide. A repeated name keeps the type found first.
                                    If Not ControlToolTypes.ContainsKey(tempName) Then ControlToolTypes.Add(tempName, t)
                                End If
                            End If
                        Next
                    End If
                Catch
                End Try
            Next
        Catch ex As ArgumentNullException
        Catch ex As System.Security.SecurityException
        Catch ex As ArgumentException
        Catch ex As System.IO.PathTooLongException
        End Try
    End Sub

#Region "IToolboxService Members"

    ''' <remarks>Not Implemented</remarks>
    Public Sub AddCreator(ByVal creator As ToolboxItemCreatorCallback, ByVal format As String) Implements System.Drawing.Design.IToolboxService.AddCreator
        'Not implemented
    End Sub

    ''' <summary>
    ''' This member, the creator members and the add-item members leave the toolbox unchanged;
    ''' entries come only from FindTools.
    ''' </summary>
    Public Sub AddCreator(ByVal creator As ToolboxItemCreatorCallback, ByVal format As String, ByVal host As System.ComponentModel.Design.IDesignerHost) Implements System.Drawing.Design.IToolboxService.AddCreator
        'Not implemented
    End Sub

    Public Sub AddLinkedToolboxItem(ByVal toolboxItem As System.Drawing.Design.ToolboxItem, ByVal category As String, ByVal host As System.ComponentModel.Design.IDesignerHost) Implements System.Drawing.Design.IToolboxService.AddLinkedToolboxItem
        'not implemented
    End Sub

    Public Sub AddLinkedToolboxItem(ByVal toolboxItem As System.Drawing.Design.ToolboxItem, ByVal host As System.ComponentModel.Design.IDesignerHost) Implements System.Drawing.Design.IToolboxService.AddLinkedToolboxItem
        'not implemented
    End Sub

    Public Sub AddToolboxItem(ByVal toolboxItem As System.Drawing.Design.ToolboxItem) Implements System.Drawing.Design.IToolboxService.AddToolboxItem
        'not implemented
    End Sub

    Public Sub AddToolboxItem(ByVal toolboxItem As System.Drawing.Design.ToolboxItem, ByVal category As String) Implements System.Drawing.Design.IToolboxService.AddToolboxItem
        'not implemented
    End Sub

    ''' <summary>
    ''' Categories are not used: Nothing is returned here, and SelectedCategory below ignores what
    ''' it is given.
    ''' </summary>
    Public ReadOnly Property CategoryNames() As System.Drawing.Design.CategoryNameCollection Implements System.Drawing.Design.IToolboxService.CategoryNames
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Passes the toolbox's own DesignerHost; the two-argument overload does not read the host.
    ''' </summary>
    Public Function DeserializeToolboxItem(ByVal serializedObject As Object) As System.Drawing.Design.ToolboxItem Implements System.Drawing.Design.IToolboxService.DeserializeToolboxItem
        Return DeserializeToolboxItem(serializedObject, DesignerHost)
    End Function

    Public Function DeserializeToolboxItem(ByVal serializedObject As Object, ByVal host As System.ComponentModel.Design.IDesignerHost) As System.Drawing.Design.ToolboxItem Implements System.Drawing.Design.IToolboxService.DeserializeToolboxItem
        ' Reverses SerializeToolboxItem. The object must be a DataObject or the cast throws, and
        ' the item is taken out by the ToolboxItem type.
        Return DirectCast(DirectCast(serializedObject, DataObject).GetData(GetType(ToolboxItem)), ToolboxItem)
    End Function

    ''' <summary>
    ''' Gets the currently Selected Toolbox item
    ''' </summary>
    ''' <returns>Toolbox Item</returns>
    Public Function GetSelectedToolboxItem() As System.Drawing.Design.ToolboxItem Implements System.Drawing.Design.IToolboxService.GetSelectedToolboxItem
        Return GetSelectedToolboxItem(Nothing)
    End Function

    ''' <summary>
    ''' gets the selected toolbox item by host.
    ''' </summary>
    ''' <returns>Toolbox Item</returns>
    Public Function GetSelectedToolboxItem(ByVal host As System.ComponentModel.Design.IDesignerHost) As System.Drawing.Design.ToolboxItem Implements System.Drawing.Design.IToolboxService.GetSelectedToolboxItem
        ' The host argument is ignored, and the first selected list entry is the answer. An entry
        ' shown as <Pointer> counts as no tool.
        If m_listView.SelectedItems.Count > 0 Then
            Dim item As ToolboxItem = CType(m_listView.SelectedItems(0).Tag, ToolboxItem)
            If item.DisplayName <> "<Pointer>" Then Return item
        End If
        Return Nothing
    End Function

    ''' <remarks>Not Implented</remarks>
    Public Function GetToolboxItems() As System.Drawing.Design.ToolboxItemCollection Implements System.Drawing.Design.IToolboxService.GetToolboxItems
        ' Returning Nothing means callers get no item collection, from this overload and from each
        ' of the overloads below.
        Return Nothing
    End Function

    ''' <remarks>Not Implented</remarks>
    Public Function GetToolboxItems(ByVal category As String) As System.Drawing.Design.ToolboxItemCollection Implements System.Drawing.Design.IToolboxService.GetToolboxItems
        Return Nothing
    End Function

    ''' <remarks>Not Implented</remarks>
    Public Function GetToolboxItems(ByVal category As String, ByVal host As System.ComponentModel.Design.IDesignerHost) As System.Drawing.Design.ToolboxItemCollection Implements System.Drawing.Design.IToolboxService.GetToolboxItems
        Return Nothing
    End Function

    ''' <remarks>Not Implented</remarks>
    Public Function GetToolboxItems(ByVal host As System.ComponentModel.Design.IDesignerHost) As System.Drawing.Design.ToolboxItemCollection Implements System.Drawing.Design.IToolboxService.GetToolboxItems
        Return Nothing
    End Function

    ''' <returns>True or False</returns>
    ''' <remarks>Not Implented</remarks>
    Public Function IsSupported(ByVal serializedObject As Object, ByVal filterAttributes As System.Collections.ICollection) As Boolean Implements System.Drawing.Design.IToolboxService.IsSupported
        ' Returns False for this overload and the one below, whatever object is offered.
        Return False
    End Function

    ''' <returns>True or False</returns>
    ''' <remarks>Not Implented</remarks>
    Public Function IsSupported(ByVal serializedObject As Object, ByVal host As System.ComponentModel.Design.IDesignerHost) As Boolean Implements System.Drawing.Design.IToolboxService.IsSupported
        Return False
    End Function

    ''' <remarks>Not Implented</remarks>
    Public Function IsToolboxItem(ByVal serializedObject As Object) As Boolean Implements System.Drawing.Design.IToolboxService.IsToolboxItem
        ' Returns False, as does the host overload below, so no object is recognised as a toolbox
        ' item.
        Return False
    End Function

    ''' <remarks>Not Implented</remarks>
    Public Function IsToolboxItem(ByVal serializedObject As Object, ByVal host As System.ComponentModel.Design.IDesignerHost) As Boolean Implements System.Drawing.Design.IToolboxService.IsToolboxItem
        Return False
    End Function

    ''' <summary>
    ''' Overloads gives Control.Refresh's signature to the interface member. It only repaints the
    ''' control and does not rescan or rebuild the list.
    ''' </summary>
    Public Overloads Sub Refresh() Implements System.Drawing.Design.IToolboxService.Refresh
        MyBase.Refresh()
    End Sub

    ''' <summary>
    ''' removes a creator By Format
    ''' </summary>
    ''' <remarks>Not Implented</remarks>
    Public Sub RemoveCreator(ByVal format As String) Implements System.Drawing.Design.IToolboxService.RemoveCreator
        'Not implemented
    End Sub

    ''' <summary>
    ''' removes a creator By Format
    ''' </summary>
    ''' <remarks>Not Implented</remarks>
    Public Sub RemoveCreator(ByVal format As String, ByVal host As System.ComponentModel.Design.IDesignerHost) Implements System.Drawing.Design.IToolboxService.RemoveCreator
        'Not implemented
    End Sub

    ''' <summary>
    ''' removes Item
    ''' </summary>
    ''' <remarks>Not Implented</remarks>
    Public Sub RemoveToolboxItem(ByVal toolboxItem As System.Drawing.Design.ToolboxItem) Implements System.Drawing.Design.IToolboxService.RemoveToolboxItem
        'Not implemented
    End Sub

    ''' <summary>
    ''' Remove TOolbox Item by Category
    ''' </summary>
    ''' <remarks>Not Implented</remarks>
    Public Sub RemoveToolboxItem(ByVal toolboxItem As System.Drawing.Design.ToolboxItem, ByVal category As String) Implements System.Drawing.Design.IToolboxService.RemoveToolboxItem
        'Not implemented
    End Sub

    ''' <remarks>Not Implented</remarks>
    Public Property SelectedCategory() As String Implements System.Drawing.Design.IToolboxService.SelectedCategory
        Get
            Return Nothing
        End Get
        Set(ByVal Value As String)
            'Not implemented
        End Set
    End Property

    ''' <summary>
    ''' With the list cleared, GetSelectedToolboxItem returns Nothing until the user picks again.
    ''' </summary>
    Public Sub SelectedToolboxItemUsed() Implements System.Drawing.Design.IToolboxService.SelectedToolboxItemUsed
        'called when a toolbox item was added to the host and deselects the item in the toolbox.
        m_listView.SelectedItems.Clear()
    End Sub

    ''' <summary>
    ''' serializes a toolbox item
    ''' </summary>
    Public Function SerializeToolboxItem(ByVal toolboxItem As System.Drawing.Design.ToolboxItem) As Object Implements System.Drawing.Design.IToolboxService.SerializeToolboxItem
        ' Wraps the item in a DataObject, which is the form DeserializeToolboxItem expects back.
        Return New DataObject(toolboxItem)
    End Function

    Public Function SetCursor() As Boolean Implements System.Drawing.Design.IToolboxService.SetCursor
        'Not needed because no drop is supported
        Return False
    End Function

    ''' <summary>
    ''' Selecting from code has no effect; the selection comes only from the list view.
    ''' </summary>
    Public Sub SetSelectedToolboxItem(ByVal toolboxItem As System.Drawing.Design.ToolboxItem) Implements System.Drawing.Design.IToolboxService.SetSelectedToolboxItem
        'Not implemented
    End Sub
#End Region
End Class
''' <summary>
''' Toolbox entry for a pull-down menu. Its TypeName is fixed to WPullDownMenu.WPullDownMenu, which
''' exempts it from WillParentSupport's menu-item rule. It builds the menu itself rather than
''' creating a component by type name.
''' </summary>
<Security.Permissions.PermissionSet(Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
Public Class MenuToolboxItem
    Inherits ToolboxItem
    Public Sub New()
        MyBase.New()
        TypeName = "WPullDownMenu.WPullDownMenu"
    End Sub
    <Security.Permissions.PermissionSet(Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
    Protected Overrides Function CreateComponentsCore(ByVal host As System.ComponentModel.Design.IDesignerHost) As System.ComponentModel.IComponent()
        ' Places a new WPullDownMenu on a menu strip and returns that strip as the created
        ' component. With a pull-down menu selected, the new menu joins the strip that owns it.
        ' Otherwise a panel is found, and its first CustomMenuStrip is used or a new one is
        ' created.
        Dim strip As WidgetControl.CustomMenuStrip = Nothing
        Dim pdm As New WPullDownMenu.WPullDownMenu
        Dim selection As ISelectionService = DirectCast(host.GetService(GetType(ISelectionService)), ISelectionService)
        If Not selection Is Nothing Then
            Dim panel As WPanel.WPanel = Nothing
            Dim rootSelect As WidgetControl.ContainedForm = TryCast(selection.PrimarySelection, WidgetControl.ContainedForm)
            If rootSelect Is Nothing Then
                Dim pullDownMenuParent As WPullDownMenu.WPullDownMenu = TryCast(selection.PrimarySelection, WPullDownMenu.WPullDownMenu)
                If Not pullDownMenuParent Is Nothing Then
                    strip = TryCast(pullDownMenuParent.Owner, WidgetControl.CustomMenuStrip)
                    If Not strip Is Nothing Then
                        ' Numbered after the existing items: a strip holding 2 items gives the new
                        ' menu its starting name plus 3.
                        pdm.Name = pdm.Name + Convert.ToString((strip.Items.Count + 1))
                        pdm.Text = pdm.Name
                        strip.Items.Add(pdm)
                        MainForm.PopulateWidgetDropdown()
                        'this causes a widget  but no form show when loading a screen defintion
                        MainForm.PropertyGrid1.SelectedObject = pdm
                        Return New System.ComponentModel.IComponent() {strip}
                    End If

                End If

            End If

            ' A selected ContainedForm contributes its first WPanel child. Any other selection is
            ' used only if it is itself a WPanel.
            If Not rootSelect Is Nothing Then
                For Each c As Control In rootSelect.Controls
                    panel = TryCast(c, WPanel.WPanel)
                    If Not panel Is Nothing Then
                        Exit For
                    End If
                Next
            Else 'could be a widget 
                panel = TryCast(selection.PrimarySelection, WPanel.WPanel)
            End If


            If Not panel Is Nothing Then
                ' Only the first CustomMenuStrip found on the panel is used.
                For Each item As Control In panel.Controls
                    If item.GetType Is GetType(WidgetControl.CustomMenuStrip) Then
                        strip = DirectCast((item), WidgetControl.CustomMenuStrip)
                        Exit For
                    End If
                Next item
                If strip Is Nothing Then
                    ' Created through the host so it is sited in the design. Its first menu gets
                    ' the suffix 1.
                    strip = DirectCast(host.CreateComponent(GetType(WidgetControl.CustomMenuStrip)), WidgetControl.CustomMenuStrip)
                    pdm.Name = pdm.Name + "1"
                    pdm.Text = pdm.Name
                    strip.Items.Add(pdm)
                Else
                    pdm.Name = pdm.Name + Convert.ToString((strip.Items.Count + 1))
                    pdm.Text = pdm.Name
                    strip.Items.Add(pdm)
                End If

                MainForm.PopulateWidgetDropdown()
                MainForm.PropertyGrid1.SelectedObject = pdm

            Else
                ' No panel was found, so strip stays Nothing and an empty array is returned below.
                ' The same happens when there is no selection service.
                System.Windows.Forms.MessageBox.Show("The selected widget does not support this child type and this type cannot be added as a level zero widget.", "Cannot Add Widget", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End If
        ' No strip: nothing is created.
        If strip Is Nothing Then
            Return New System.ComponentModel.IComponent() {}
        End If
        Return New System.ComponentModel.IComponent() {strip}
    End Function
End Class
<System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
Public Class ChildMenuToolboxItem
    Inherits ToolboxItem
    ''' <summary>
    ''' The concrete menu-item type to create. TypeName keeps only its short name, such as
    ''' WMenuButton, which is the form that WillParentSupport compares.
    ''' </summary>
    Public ItemType As Type = Nothing
    Public Sub New(ByVal t As System.Type)
        MyBase.New()
        ItemType = t
        TypeName = t.Name
    End Sub
    <System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
    Protected Overrides Function CreateComponentsCore(ByVal host As System.ComponentModel.Design.IDesignerHost) As System.ComponentModel.IComponent()
        ' Created through the host so it gets a site, whose name is copied below. The cast
        ' requires the type to be a ToolStripItem.
        Dim m As ToolStripItem = DirectCast(host.CreateComponent(ItemType), ToolStripItem)
        ' Mono's designer leaves a new item's Name and Text empty, where .NET's gives both the
        ' name it is created with.
        m.Name = m.Site.Name
        m.Text = m.Name
        Dim selection As ISelectionService = DirectCast(host.GetService(GetType(ISelectionService)), ISelectionService)
        If Not selection Is Nothing Then
            If Not m Is Nothing Then
                Dim pdm As WPullDownMenu.WPullDownMenu = TryCast(selection.PrimarySelection, WPullDownMenu.WPullDownMenu)
                If Not pdm Is Nothing Then
                    ' Attached to the selected pull-down menu's drop-down items and returned as
                    ' the created component.
                    pdm.DropDownItems.Add(m)
                Else
                    ' With no pull-down menu selected, the item is destroyed and nothing is created.
                    System.Windows.Forms.MessageBox.Show("A Pulldown Menu must be selected to create menu item widgets.", "Unable to Create Menu Widget", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    host.DestroyComponent(m)
                    Return New System.ComponentModel.IComponent() {}
                End If
            End If
        End If
        ' Also reached when there is no selection service, in which case the item is returned
        ' without being attached to any menu.
        Return New System.ComponentModel.IComponent() {m}
    End Function
End Class

''' <summary>
''' Plain name-and-type pair built by PopulateToolboxItems and read by UpdateToolboxItems to make
''' each toolbox entry.
''' </summary>
<Serializable()> Public Class ToolItem
    Private m_Name As String = Nothing
    Private m_Type As Type = Nothing

    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property

    Public Property Type() As Type
        Get
            Return m_Type
        End Get
        Set(ByVal Value As Type)
            m_Type = Value
        End Set
    End Property
End Class
