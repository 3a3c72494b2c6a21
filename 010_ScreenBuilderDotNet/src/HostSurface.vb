' Hosts a form designer and keeps a property grid, a widget dropdown and the project's modified
' flag in step with what happens on the design surface. At construction it swaps in its own
' designer services and takes the surface's selection, component-change and behavior services into
' WithEvents fields so the handlers below fire. A control placed straight on the design form is
' wrapped in a new ContainedForm window that holds it docked. Selecting a widget inside such a
' window moves the selection to the window, while the grid shows the widget. The
' m_internalSelectionChange flag marks selection and grid changes made by these handlers, so
' re-entrant SelectionChanged calls can tell them from the user's. Removing a top-level window is
' refused unless UserIntendedDeletion is set or undo is running.
Imports System.ComponentModel.Design
Imports System.ComponentModel.Design.Serialization
Imports System.Drawing
Imports System.Windows.Forms.Design
Imports System.Windows.Forms.Design.Behavior
Imports Microsoft.CSharp
Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports WidgetControl

Public Class HostSurface
    Inherits DesignSurface
    ''' <summary>
    ''' Only stored and returned through ProjectFileName; nothing in this class reads it otherwise.
    ''' </summary>
    Private m_fileName As String
    Private WithEvents m_SelectionService As ISelectionService
    Private WithEvents m_ComponentChangeService As IComponentChangeService
    ''' <summary>
    ''' Filled lazily by PropGrid; because the field is WithEvents, PropertyValueChanged gets hooked
    ''' when the grid is first fetched.
    ''' </summary>
    Private WithEvents m_PropertyGrid As PropertyGrid
    ''' <summary>
    ''' The root form; handlers compare against it to tell top-level controls, which get wrapped in
    ''' windows, from nested ones.
    ''' </summary>
    Private WithEvents m_DesignForm As Form
    Private WithEvents m_undoEngine As UndoEngineExt
    Private WithEvents m_BehaviorService As BehaviorService

    ''' <summary>
    ''' "None" means no toolbox drag is under way; ComponentAdded resets it, and SelectionChanged
    ''' only redirects a widget click to its window while it is "None".
    ''' </summary>
    Private m_toolboxDragDropType As String = "None"
    ''' <summary>
    ''' Each place that sets this saves the old value and restores it in Finally, so nested changes
    ''' unwind back to the outer state.
    ''' </summary>
    Private m_internalSelectionChange As Boolean = False

    ''' <summary>
    ''' Callers set this around deletions they mean; ComponentRemoving throws for a window on the
    ''' design form while it is False and no undo is running.
    ''' </summary>
    Public UserIntendedDeletion As Boolean = False

    Public Property ProjectFileName() As String
        Get
            Return m_fileName
        End Get
        Set(ByVal Value As String)
            m_fileName = Value
        End Set
    End Property

    Private ReadOnly Property PropGrid() As PropertyGrid
        Get
            ' Stays Nothing until something registers a PropertyGrid service on this surface.
            If m_PropertyGrid Is Nothing Then
                m_PropertyGrid = TryCast(GetService(GetType(PropertyGrid)), _
                  PropertyGrid)
            End If
            Return m_PropertyGrid
        End Get
    End Property

    Public ReadOnly Property DesignerHost() As IDesignerHost
        Get
            ' Looked up on every call, not cached.
            Return TryCast(GetService(GetType(IDesignerHost)), IDesignerHost)
        End Get
    End Property

    Public Property ToolboxDragDropType() As String
        Get
            Return (m_toolboxDragDropType)
        End Get
        Set(ByVal Value As String)
            ' Assigning an equal value leaves the field untouched.
            If m_toolboxDragDropType <> Value Then
                m_toolboxDragDropType = Value
            End If
        End Set
    End Property

    Public Property DesignForm() As Form
        Get
            Return m_DesignForm
        End Get
        Set(ByVal Value As Form)
            m_DesignForm = Value
        End Set
    End Property

    Public ReadOnly Property UndoEngineInstance() As UndoEngineExt
        Get
            Return (m_undoEngine)
        End Get
    End Property

    ''' <summary>
    ''' Services are registered here, before any designer is loaded into the surface.
    ''' </summary>
    Public Sub New()
        Call InitServices()
    End Sub
    Private Sub InitServices()
        ' AddService replaces any existing registration, so each call here overrides the default
        ' the DesignSurface supplied.
        AddService(GetType(INameCreationService), New BPNameCreationService)
        ' The new filter wraps the previous ITypeDescriptorFilterService: the argument is
        ' evaluated before AddService removes the old one.
        AddService(GetType(ITypeDescriptorFilterService), New ControlsPropertyFilter(CType(GetService(GetType(ITypeDescriptorFilterService)), ITypeDescriptorFilterService)))
        ' Given the container, not the surface: on Mono the surface's Dispose otherwise throws.
        AddService(GetType(IMenuCommandService), New MenuCommandService(ServiceContainer))
        ' Must follow the MenuCommandService registration, since it fetches that service to add
        ' the layout commands.
        LayoutCommands.AddTo(CType(GetService(GetType(IMenuCommandService)), IMenuCommandService), ServiceContainer)
        AddService(GetType(IDesignerSerializationService), New DesignerSerializationService(ServiceContainer))
        AddService(GetType(ITypeResolutionService), New TypeResolutionService)

        AddService(GetType(ComponentSerializationService), _
           New CodeDomComponentSerializationService(ServiceContainer))

        ' These are the surface's own services; assigning them to WithEvents fields attaches the
        ' handlers below.
        m_SelectionService = TryCast(ServiceContainer.GetService(GetType(ISelectionService)), ISelectionService)
        m_ComponentChangeService = TryCast(ServiceContainer.GetService(GetType(IComponentChangeService)), IComponentChangeService)
        m_BehaviorService = TryCast(ServiceContainer.GetService(GetType(BehaviorService)), BehaviorService)

        ' The custom undo engine replaces the UndoEngine service and stays disabled until
        ' something sets Enabled through UndoEngineInstance.
        m_undoEngine = New UndoEngineExt(ServiceContainer)
        If Not m_undoEngine Is Nothing Then
            m_undoEngine.Enabled = False
            ServiceContainer.RemoveService(GetType(UndoEngine), False)
            ServiceContainer.AddService(GetType(UndoEngine), m_undoEngine)
        End If
    End Sub
    ''' <summary>
    ''' ServiceContainer.AddService throws if the type is already registered, so the old entry is
    ''' removed first.
    ''' </summary>
    Public Sub AddService(ByVal type As System.Type, _
         ByVal instance As Object)
        ServiceContainer.RemoveService(type, False)
        ServiceContainer.AddService(type, instance)
    End Sub

    Public Sub DisableNameCreation()
    End Sub

    Public Sub EnableNameCreation()
    End Sub


    Private Sub m_SelectionService_SelectionChanging(sender As Object, e As EventArgs) Handles m_SelectionService.SelectionChanging
        If Not m_SelectionService Is Nothing Then
            Dim selection = TryCast(m_SelectionService.PrimarySelection, Control)
        End If
    End Sub

    ''' <summary>
    ''' With more than one component selected the grid is cleared; with one control the grid target
    ''' and sometimes the selection itself are adjusted.
    ''' </summary>
    Private Sub m_SelectionService_SelectionChanged(ByVal sender As Object, _
      ByVal e As EventArgs) Handles m_SelectionService.SelectionChanged

        If Not m_SelectionService Is Nothing Then

            If m_SelectionService.GetSelectedComponents().Count > 1 Then
                PropGrid.SelectedObject = Nothing
            Else
                Dim gridObject As Component
                Dim comp = TryCast(m_SelectionService.PrimarySelection, _
                  Control)
                gridObject = comp
                ' A control that Redo has already disposed may still be the primary selection.
                If Not comp Is Nothing AndAlso Not comp.IsDisposed Then
                    ' Reading Handle makes sure the control's window handle exists before it is
                    ' used further.
                    Dim handle As IntPtr = comp.Handle

                    ' The base design form by that name leaves the grid as it is.
                    If comp.Name = "BPBaseDesignForm" Then
                        Exit Sub
                    End If

                    ' When a window is selected, the grid shows the widget it wraps, its first
                    ' child, while the selection stays on the window.
                    If comp.GetType Is GetType(WidgetControl.ContainedForm) Then 'database or tab

                        Dim wasInternal = m_internalSelectionChange
                        m_internalSelectionChange = True
                        Try
                            If comp.Controls.Count > 0 Then
                                PropGrid.SelectedObject = comp.Controls(0)
                            End If
                        Finally
                            m_internalSelectionChange = wasInternal
                        End Try

                    ElseIf comp Is m_DesignForm Then
                        'do nothing
                    Else
                        ' A user click on a widget inside a window moves the selection to the
                        ' window, so the window is what gets moved. The nested SelectionChanged
                        ' sees the flag set and only updates the grid; this call then continues
                        ' and sets the grid to the widget itself.
                        If Not m_internalSelectionChange AndAlso m_toolboxDragDropType = "None" AndAlso (Not TypeOf comp Is MenuStrip) AndAlso
                                 comp.Parent IsNot Nothing AndAlso comp.Parent.GetType Is GetType(WidgetControl.ContainedForm) Then
                            Dim wasInternal = m_internalSelectionChange
                            m_internalSelectionChange = True
                            Try
                                m_SelectionService.SetSelectedComponents(New Object() {comp.Parent})
                            Finally
                                m_internalSelectionChange = wasInternal
                            End Try
                        End If

                        ' For a CustomMenuStrip, the item under the mouse pointer becomes the
                        ' selection and the grid target.
                        Dim cms = TryCast(comp, CustomMenuStrip)

                        If Not cms Is Nothing Then
                            'creates a menu button or menu toggle

                            Dim it As ToolStripItem = cms.GetItemAt(cms.PointToClient(Cursor.Position))

                            ' With no item under the pointer, the item already shown in the grid
                            ' is kept if it belongs to this strip, else the first item is used.
                            ' For example, a click on empty space in a three-item strip while the
                            ' grid shows the second item keeps the second.
                            If it Is Nothing Then
                                If cms.Items.Count > 0 Then
                                    If cms.Items.Contains(PropGrid.SelectedObject) Then
                                        it = PropGrid.SelectedObject

                                    Else
                                        it = cms.Items(0)

                                    End If
                                End If
                            End If

                            ' A strip with no items leaves the grid and the selection unchanged.
                            If it Is Nothing Then
                                Exit Sub
                            End If

                            Dim wasInternal As Boolean
                            Try
                                wasInternal = m_internalSelectionChange
                                m_internalSelectionChange = True
                                ' Selecting the item raises SelectionChanged again, and the flag
                                ' marks that call as one of this handler's own.
                                m_SelectionService.SetSelectedComponents(New Object() {it})
                                gridObject = it
                            Finally
                                m_internalSelectionChange = wasInternal
                            End Try

                        End If
                        ' gridObject is the chosen menu item if one was picked above, otherwise the
                        ' clicked control.
                        Dim gridWasInternal = m_internalSelectionChange
                        m_internalSelectionChange = True
                        Try
                            PropGrid.SelectedObject = gridObject
                        Finally
                            m_internalSelectionChange = gridWasInternal
                        End Try
                    End If


                Else
                    ' A selected component that is not a control only reaches the grid if it is a
                    ' ToolStripMenuItem; otherwise the grid keeps its previous object.
                    Dim menuItem = TryCast(m_SelectionService.PrimarySelection, 
                                        ToolStripMenuItem)
                    If Not menuItem Is Nothing Then
                        PropGrid.SelectedObject = menuItem
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lets other code ignore selection events raised while this class is itself changing the
    ''' selection or grid.
    ''' </summary>
    ReadOnly Property InternalSelectionChangeOccurring As Boolean
        Get
            Return m_internalSelectionChange
        End Get
    End Property

    Public Property CurrentlySelectedObject As Object
        Get
            If Not m_SelectionService Is Nothing Then
                Return m_SelectionService.PrimarySelection
            End If
            Return Nothing
        End Get
        Set(value As Object)
            If Not m_SelectionService Is Nothing Then
                m_SelectionService.SetSelectedComponents(New Object() {value}, SelectionTypes.Auto)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Runs before the component is added. A named menu item whose owner is missing or exactly a
    ''' MenuStrip is tagged as a pull-down menu; any other owner, including derived strip types,
    ''' makes it a menu button. Items with no name are left untagged.
    ''' </summary>
    Private Sub m_ComponentChangeService_ComponentAdding(ByVal sender As Object, ByVal e As System.ComponentModel.Design.ComponentEventArgs) Handles m_ComponentChangeService.ComponentAdding
        Dim cont As ToolStripMenuItem
        cont = TryCast(e.Component, ToolStripMenuItem)

        If Not cont Is Nothing Then
            Dim itemName = cont.Name
            If Not String.IsNullOrEmpty(itemName) Then
                If cont.Owner Is Nothing OrElse cont.Owner.GetType Is GetType(MenuStrip) Then
                    'set as pulldown menu
                    cont.Tag = "WPullDownMenu"
                Else
                    'set as menu button
                    cont.Tag = "WMenuButton"
                End If
            End If
        Else
            'create any underlying objects required for the component

            Dim comp = TryCast(e.Component, IWidget)
            ' Widgets get their underlying objects set up before they join the design.
            If Not comp Is Nothing Then
                Call comp.Initialize()
                WidgetManagement.Init_Object(comp)
            End If

        End If
    End Sub

    ''' <summary>
    ''' After any addition the widget dropdown is rebuilt, a finished drop ends toolbox drag mode,
    ''' and the selection is set for the new component.
    ''' </summary>
    Private Sub m_ComponentChangeService_ComponentAdded(ByVal sender As Object, ByVal e As System.ComponentModel.Design.ComponentEventArgs) Handles m_ComponentChangeService.ComponentAdded
        Dim cont As Component
        cont = DirectCast(e.Component, Component)

        If Not MainForm Is Nothing Then
            MainForm.PopulateWidgetDropdown()
        End If

        If Not cont Is Nothing Then

            ' Resetting here lets SelectionChanged resume moving widget clicks to their windows.
            m_toolboxDragDropType = "None"

            ' Only widgets mark the project modified on this path.
            If TypeOf cont Is IWidget Then
                MainForm.ProjectModified = True
            End If

            ' Menu sub-items are shown in the grid without changing the designer selection. All
            ' other components become the selection, but for copies being pasted.
            If IsMenuSubItem(cont) Then
                m_PropertyGrid.SelectedObject = cont
            ElseIf DesignerHost.TransactionDescription = "Paste" Then
                ' Mono's Paste puts each copy into the selected container, so the selection stays
                ' on a panel (or its window) and is otherwise the design form, as when placing.
                Dim target As Object = m_SelectionService.PrimarySelection
                Dim win = TryCast(target, ContainedForm)
                If Not win Is Nothing AndAlso win.Controls.Count > 0 Then
                    target = win.Controls(0)
                End If
                If Not TypeOf target Is WPanel.WPanel Then
                    m_SelectionService.SetSelectedComponents(New Object() {m_DesignForm})
                End If
            Else
                ' Selecting the new component raises SelectionChanged, which may move the
                ' selection to the component's window.
                m_SelectionService.SetSelectedComponents(New System.ComponentModel.Component() {cont})
            End If
        Else
            If e.Component.GetType Is GetType(ToolStripMenuItem) AndAlso TryCast(e.Component, ToolStripMenuItem).OwnerItem Is Nothing Then
                'it's one of the root items in a menu strip...  make it selected                
                m_SelectionService.SetSelectedComponents(New System.ComponentModel.Component() {cont})
            End If
            MainForm.ProjectModified = True
        End If
    End Sub

    ''' <summary>
    ''' Returns True only for the three menu widget types; the checks compare exact types, so
    ''' derived types give False.
    ''' </summary>
    Public Function IsMenuSubItem(ByVal cont As System.ComponentModel.Component) As Boolean
        If cont.GetType Is GetType(WMenuButton.WMenuButton) Then
        ElseIf cont.GetType Is GetType(WMenuToggle.WMenuToggle) Then
        ElseIf cont.GetType Is GetType(WMenuSeparator.WMenuSeparator) Then
        Else

            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Only controls sitting directly on the design form, other than the form itself, can be
    ''' refused here.
    ''' </summary>
    Private Sub m_ComponentChangeService_ComponentRemoving(ByVal sender As Object, ByVal e As System.ComponentModel.Design.ComponentEventArgs) Handles m_ComponentChangeService.ComponentRemoving
        Dim cont As Control
        cont = TryCast(e.Component, Control)

        If Not cont Is Nothing Then
            ' A direct child of the design form is a wrapper window. Throwing here, before removal
            ' happens, blocks it unless UserIntendedDeletion is set or Undo and Redo remove it.
            If cont IsNot m_DesignForm AndAlso cont.Parent Is m_DesignForm AndAlso Not UserIntendedDeletion AndAlso Not m_undoEngine.UndoInProgress Then
                Throw New Exception
            End If
        End If

    End Sub

    ''' <summary>
    ''' Every removal rebuilds the widget dropdown and marks the project modified.
    ''' </summary>
    Private Sub m_ComponentChangeService_ComponentRemoved(ByVal sender As Object, ByVal e As System.ComponentModel.Design.ComponentEventArgs) Handles m_ComponentChangeService.ComponentRemoved
        Dim cont As Control
        cont = TryCast(e.Component, Control)

        If Not cont Is Nothing Then
            If cont IsNot m_DesignForm AndAlso cont.Parent Is m_DesignForm Then

            End If
        End If
        ' A grid left showing a removed component throws when it next paints it.
        If PropGrid.SelectedObject Is e.Component Then
            PropGrid.SelectedObject = Nothing
        End If
        MainForm.PopulateWidgetDropdown()
        MainForm.ProjectModified = True
    End Sub

    ''' <summary>
    ''' Wraps top-level controls in windows, moves windows to follow their widgets, moves controls
    ''' into a window's panel, refreshes the grid, and marks the project modified.
    ''' </summary>
    Private Sub m_ComponentChangeService_ComponentChanged(ByVal sender As Object, ByVal e As System.ComponentModel.Design.ComponentChangedEventArgs) Handles m_ComponentChangeService.ComponentChanged

        Dim cont = TryCast(e.Component, Control)

        If Not cont Is Nothing Then
            ' A control changed while still sitting directly on the design form, that is neither
            ' the form nor a window, gets wrapped in a new window.
            If Not cont Is m_DesignForm AndAlso Not cont.GetType Is GetType(ContainedForm) Then
                If cont.Parent Is m_DesignForm Then
                    'Move the component to child form to make them moveable
                    Dim window = TryCast(DesignerHost.CreateComponent(GetType(ContainedForm)), ContainedForm)

                    If Not window Is Nothing Then
                        window.Parent = m_DesignForm

                        ' The window takes the control's position, read before the control is
                        ' moved into it.
                        window.Location = New System.Drawing.Point(cont.Location)
                        ' The window is sized so its client area fits the control: with a 100x50
                        ' control, a border width of 1, a frame border height of 4 and a caption
                        ' of 23, the window is 102 by 81.
                        window.Size = New Size(cont.Width + SystemInformation.BorderSize.Width * 2, cont.Height + SystemInformation.FrameBorderSize.Height * 2 + SystemInformation.CaptionHeight)
                        ' The control type's toolbox bitmap, if any, becomes the window icon; a
                        ' failed icon conversion is ignored and the window keeps its default icon.
                        Dim bitmapAttribute As Drawing.ToolboxBitmapAttribute = TryCast(System.ComponentModel.TypeDescriptor.GetAttributes(cont.GetType).Item(GetType(System.Drawing.ToolboxBitmapAttribute)), System.Drawing.ToolboxBitmapAttribute)

                        If Not bitmapAttribute Is Nothing Then
                            Dim bm As Bitmap = TryCast(bitmapAttribute.GetImage(cont.GetType, False), Bitmap)
                            Try
                                If Not bm Is Nothing Then

                                    Try
                                        Dim ico As Icon = Icon.FromHandle(bm.GetHicon)
                                        window.Icon = ico
                                    Catch ex As Exception
                                    End Try
                                End If
                            Finally
                            End Try
                        End If


                        ' Docking to Fill makes the widget take up the window's whole client area.
                        cont.Parent = window
                        cont.Dock = DockStyle.Fill
                        ' The new window is titled with its widget's name.
                        window.Title = cont.Site.Name

                        ' Selects the new window, the control's parent after the move above.
                        CurrentlySelectedObject = cont.Parent
                    End If
                Else
                    ' A widget docked to Fill cannot move inside its window, so its new Location
                    ' is applied to the window: a widget dragged to (40,60) puts the window at
                    ' (40,60).
                    If Not e.Member Is Nothing AndAlso e.Member.Name = "Location" Then
                        'this can't move relative to the child form due to the dock property being filled.
                        'so instead, the child form gets moved to preserve the location of the underlying widget

                        If Not cont.Parent Is Nothing AndAlso cont.Parent.GetType Is GetType(ContainedForm) AndAlso cont.Dock = DockStyle.Fill AndAlso Not e.NewValue Is Nothing Then
                            cont.Parent.Location = CType(e.NewValue, Point)
                        End If
                    End If
                End If
            End If

            ' When a window's Controls change and it holds more than one control with a panel at
            ' index 1, every other control is moved into a panel at its same position.
            If Not e.Member Is Nothing AndAlso e.Member.Name = "Controls" AndAlso cont.GetType Is GetType(ContainedForm) Then
                Dim cc = TryCast(e.NewValue, Form.ControlCollection)
                If Not cc Is Nothing AndAlso cc.Count > 1 Then
                    ' The loop below replaces this with the last panel found in the collection.
                    Dim targetPanel = TryCast(cc(1), WPanel.WPanel)

                    If Not targetPanel Is Nothing Then
                        For Each d As Control In cc
                            If d.GetType Is GetType(WPanel.WPanel) Then
                                targetPanel = d
                            End If
                        Next
                    End If

                    If Not targetPanel Is Nothing Then

                        ' A copy is walked, because each move takes a control out of cc.
                        For Each d As Control In New ArrayList(cc)
                            Dim pos = d.Location

                            If d IsNot targetPanel Then
                                d.Parent = targetPanel
                                d.Location = pos
                            End If
                        Next
                    End If
                End If
            End If

            ' Mono reports a control added to a window as a change of the control's Parent instead:
            ' there too, a control added to a panel's window goes into the panel.
            Dim pcf = TryCast(cont.Parent, ContainedForm)
            ' Only applies when the window holds more than one control and its first is a panel;
            ' the control keeps its position inside that panel.
            If Not e.Member Is Nothing AndAlso e.Member.Name = "Parent" AndAlso Not pcf Is Nothing AndAlso pcf.Controls.Count > 1 AndAlso TypeOf pcf.Controls(0) Is WPanel.WPanel Then
                Dim pos = cont.Location
                cont.Parent = pcf.Controls(0)
                cont.Location = pos
            End If

            ' If the changed control is the one shown in the grid, or that control's parent, the
            ' grid and the control are repainted and the changed control becomes the selection.
            If Not PropGrid.SelectedObject Is Nothing Then

                Dim selectedControl = TryCast(PropGrid.SelectedObject, Control)

                If Not selectedControl Is Nothing AndAlso Not selectedControl.Parent Is Nothing Then
                    If cont Is PropGrid.SelectedObject OrElse PropGrid.SelectedObject.parent Is cont Then

                        PropGrid.Refresh()
                        selectedControl.Refresh()

                        m_SelectionService.SetSelectedComponents(New Object() {cont})
                    End If
                End If
            End If


            ' Widgets mark the project modified; other controls reach the end without setting it.
            If TypeOf cont Is IWidget Then
                MainForm.ProjectModified = True
                Exit Sub
            End If
        Else
            ' A change to a component that is not a control refreshes the grid when a menu item is
            ' selected, and marks the project modified.
            Dim menuItem As ToolStripMenuItem
            menuItem = TryCast(m_SelectionService.PrimarySelection, ToolStripMenuItem)

            If Not menuItem Is Nothing Then
                PropGrid.Refresh()
            End If
            MainForm.ProjectModified = True
        End If
    End Sub

    Private Sub m_BehaviorService_BeginDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.Design.Behavior.BehaviorDragDropEventArgs) Handles m_BehaviorService.BeginDrag
        Console.WriteLine("GotHere")
    End Sub

    Private Sub m_BehaviorService_EndDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.Design.Behavior.BehaviorDragDropEventArgs) Handles m_BehaviorService.EndDrag
        Console.WriteLine("GotHere")
    End Sub

    ''' <summary>
    ''' A rename through the grid rebuilds the widget dropdown, then selects the renamed widget's
    ''' entry in it.
    ''' </summary>
    Private Sub m_PropertyGrid_PropertyValueChanged(ByVal s As Object, ByVal e As System.Windows.Forms.PropertyValueChangedEventArgs) Handles m_PropertyGrid.PropertyValueChanged

        If e.ChangedItem.Label = "Name" OrElse e.ChangedItem.Label = "(Name)" Then
            MainForm.PopulateWidgetDropdown()

            If Not PropGrid.SelectedObject Is Nothing Then
                Dim widget = TryCast(PropGrid.SelectedObject, IWidget)
                If (widget IsNot Nothing) Then

                    ' Entries are matched by reference to the widget, and the search stops at the
                    ' first match.
                    For Each item As MainForm.WidgetComboItem In MainForm.m_currentWidgetCombo.Items

                        If item.widget Is widget Then
                            MainForm.m_currentWidgetCombo.SelectedItem = item
                            Exit Sub
                        End If

                    Next
                End If

            End If
        End If

    End Sub

End Class
