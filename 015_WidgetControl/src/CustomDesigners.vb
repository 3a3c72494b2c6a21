' Designer support for a forms design surface. Most classes derive from ControlDesigner. Their
' OnDragEnter overrides reject every drop, and their PreFilterProperties overrides hide or replace
' chosen grid properties. One designer moves the selection glyphs after a resize. Another refuses
' child controls on the root document. The tool strip designer recolours the selected menu item
' and opens or closes the overflow drop-down to match. Each Initialize override traps exceptions
' and writes them to the console, so a designer whose base setup threw is still handed back to the
' host. The services, timer and event hooks exist only if Initialize ran far enough, so every
' later handler depends on that earlier call.
Imports System.ComponentModel
Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Design
Imports System.Windows.Forms.Design
Imports System.Windows.Forms.Design.Behavior
Imports System.ComponentModel.Design


''' <summary>
''' Designer that keeps the Visible value off the live control. It also stops drops onto the control
''' and resyncs selection glyphs once the control has stopped resizing.
''' </summary>
Public Class CustomControlDesigner
    Inherits ControlDesigner

    ''' <summary>
    ''' Stays Nothing when the host offers no BehaviorService or Initialize threw first;
    ''' internalTimer_Tick checks for that before use.
    ''' </summary>
    Dim behaviorSvc As BehaviorService = Nothing

    Public Sub New()
    End Sub

    ''' <summary>
    ''' WithEvents wires internalControl_SizeChanged on assignment, and setting the field to Nothing
    ''' in Dispose unwires it.
    ''' </summary>
    Private WithEvents internalControl As System.Windows.Forms.Control
    Private WithEvents internalTimer As System.Windows.Forms.Timer

    Public Overrides Sub Initialize(ByVal component As System.ComponentModel.IComponent)
        Try

            MyBase.Initialize(component)
            m_baseInitialized = True

            ' initialize the timer used to sync the control 
            ' selection with the designer's selected object.
            internalTimer = New Timer
            ' The 50 ms interval is a quiet period rather than a poll. The timer is only started
            ' from SizeChanged and stops itself on the first Tick.
            internalTimer.Interval = 50
            internalTimer.Enabled = False

            ' get the control that the designer is designing,
            ' and use it to raise events.
            internalControl = MyBase.Control

            ' set the reference to the behavior service.
            behaviorSvc = TryCast(Me.GetService(GetType(BehaviorService)), BehaviorService)

            ' This is how we allow the component this designer is associaed with to be draggable
            EnableDragDrop(True)
        Catch ex As Exception
            ' The exception is swallowed. Any field not reached keeps its default, so
            ' internalTimer, internalControl or behaviorSvc may be Nothing after this.
            Console.WriteLine(ex.Message)
        End Try
    End Sub 'Initialize

    ''' <summary>
    ''' The base handler is not called and Effect is forced to None, so nothing can be dropped onto
    ''' the designed control.
    ''' </summary>
    Protected Overrides Sub OnDragEnter(ByVal de As DragEventArgs)
        de.Effect = DragDropEffects.None

    End Sub

    ''' <summary>
    ''' Mono's base designer can stop part way through Initialize (it sets the control's Text,
    ''' which some widgets refuse), and its Dispose then throws; such a designer is not disposed.
    ''' </summary>
    Private m_baseInitialized As Boolean

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The null check covers a designer whose Initialize threw before the timer was created.
        If disposing AndAlso internalTimer IsNot Nothing Then
            internalTimer.Dispose()
            internalTimer = Nothing
            ' Clearing the WithEvents field detaches the SizeChanged handler, so a later resize
            ' cannot reach the disposed timer.
            internalControl = Nothing
        End If
        If m_baseInitialized Then MyBase.Dispose(disposing)
    End Sub


    ''' <summary>
    ''' Stop followed by Start restarts the countdown. Example: during a drag that changes the size
    ''' every 10 ms, the timer never reaches 50 ms until the drag ends, so SyncSelection runs once,
    ''' 50 ms after the last change.
    ''' </summary>
    Private Sub internalControl_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles internalControl.SizeChanged
        ' sync the control selection with designer's selected object.
        internalTimer.Stop()
        internalTimer.Start()

    End Sub 'internalControl_SizeChanged

    Private Sub internalTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles internalTimer.Tick
        ' sync the control selection with designer's selected object.
        internalTimer.Enabled = False
        ' Disabling first makes the tick one-shot. SyncSelection then moves the selection glyphs
        ' to the control's new bounds.
        If (behaviorSvc Is Nothing = False) Then
            behaviorSvc.SyncSelection()
        End If
    End Sub 'internalTimer_Tick

    ''' <summary>
    ''' Both accessors use Component.Site without a check, so they need a sited component.
    ''' </summary>
    Private Property Name() As String
        Get
            Return MyBase.Component.Site.Name
        End Get
        Set(ByVal Value As String)
            Dim designerHost As IDesignerHost = TryCast(GetService(GetType(System.ComponentModel.Design.IDesignerHost)), IDesignerHost)
            ' The site is renamed only when no designer host exists or the host has finished
            ' loading. While a form is being loaded, the setter has no effect.
            If (designerHost Is Nothing) OrElse ((designerHost Is Nothing) = False AndAlso designerHost.Loading = False) Then
                MyBase.Component.Site.Name = Value
            End If
        End Set
    End Property

    Public Property Visible() As Boolean
        Get
            ' The value is read from ShadowProperties rather than from the control. The setter
            ' below therefore changes only the designer's copy and leaves the control visible on
            ' the design surface.
            Return CBool(ShadowProperties("Visible"))
        End Get
        Set(ByVal Value As Boolean)
            ShadowProperties("Visible") = Value
        End Set
    End Property

    Protected Overrides Sub PreFilterProperties(ByVal properties As System.Collections.IDictionary)
        MyBase.PreFilterProperties(properties)
        Dim attrnames() As String = New String() {"Name", "Visible"}
        Dim oldProp As PropertyDescriptor
        Dim newProp As PropertyDescriptor
        ' Declared with upper bound -1, this is a zero-length array, so CreateProperty adds no
        ' extra attributes to the new descriptors.
        Dim atts((-1)) As Attribute
        Dim i As Integer

        For i = 0 To attrnames.Length - 1
            oldProp = TryCast(properties.Item(attrnames(i)), PropertyDescriptor)
            ' A key the component does not expose returns Nothing here and is skipped. Only
            ' existing Name and Visible descriptors are replaced.
            If (oldProp Is Nothing) = False Then
                ' The rebuilt descriptor is declared against CustomControlDesigner instead of the
                ' control's type, so grid reads and writes of that name are directed at this
                ' designer's member of the same name.
                newProp = TypeDescriptor.CreateProperty(GetType(CustomControlDesigner), oldProp, atts)
                properties.Item(attrnames(i)) = newProp
            End If
        Next

        'do not show these
        properties.Remove("Locked")
        ' IDictionary.Remove does nothing for a missing key, so these removals are harmless on
        ' controls that lack such properties.
        properties.Remove("MaxPens")
        properties.Remove("RetainRaster")
        properties.Remove("ValidPoints")
    End Sub

End Class

''' <summary>
''' Designer whose drop-in defaults fill an empty StringOrStringArray default property with the
''' component's site name, and which hides Locked from the grid.
''' </summary>
Public Class PrinterControlDesigner
    Inherits ControlDesigner

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Sub Initialize(ByVal component As System.ComponentModel.IComponent)
        Try
            MyBase.Initialize(component)

            ' This is how we allow the component this designer is associaed to be draggable
            EnableDragDrop(True)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub 'Initialize

    Protected Overrides Sub OnDragEnter(ByVal de As DragEventArgs)
        ' Refuse all drops onto the designed control.
        de.Effect = DragDropEffects.None
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Public Property Visible() As Boolean
        Get
            Return CBool(ShadowProperties("Visible"))
        End Get
        Set(ByVal Value As Boolean)
            ShadowProperties("Visible") = Value
        End Set
    End Property

    ''' <summary>
    ''' The base method is not called, so the base designer's default Text assignment is replaced by
    ''' the steps below. Without a site there is no name to copy and nothing is changed.
    ''' </summary>
    Public Overrides Sub OnSetComponentDefaults()

        Dim ctlSite As ISite = MyBase.Component.Site
        If (ctlSite Is Nothing = False) Then
            Dim designedComponent As IComponent = MyBase.Component

            'get the default property of the designed object.
            Dim pd As PropertyDescriptor = TypeDescriptor.GetDefaultProperty(designedComponent)

            'if the default property is an empty StringOrStringArray, set it to the component's name.
            If ((pd Is Nothing) = False) Then
                ' Only a default property of exactly type StringOrStringArray is touched; other
                ' types keep their values.
                If (pd.PropertyType.Equals(GetType(StringOrStringArray))) Then
                    Dim dataValue As StringOrStringArray = CType(pd.GetValue(designedComponent), StringOrStringArray)
                    Dim strValue As String = dataValue.s 'to avoid a recursive call
                    ' Both Nothing and a zero-length string count as empty. Example: a new control
                    ' sited as "printer1" with an empty value receives New
                    ' StringOrStringArray("printer1"), while a non-empty value is kept.
                    If (strValue Is Nothing OrElse strValue.Length = 0) Then
                        pd.SetValue(designedComponent, New StringOrStringArray(ctlSite.Name)) 'Set with default name'
                    End If
                End If
            End If

        End If

    End Sub

    Protected Overrides Sub PreFilterProperties(ByVal properties As System.Collections.IDictionary)
        MyBase.PreFilterProperties(properties)

        'do not show these
        properties.Remove("Locked")
    End Sub

End Class

''' <summary>
''' Root designer that keeps every child control and dropped item off the designed document.
''' </summary>
Public Class MyDocViewDesigner
    Inherits DocumentDesigner

    Dim m_DVC As DesignerVerbCollection = Nothing

    Public Sub New()
        MyBase.new()
    End Sub

    Public Overrides Sub Initialize(ByVal component As System.ComponentModel.IComponent)
        Try
            MyBase.Initialize(component)

        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub 'Initialize

    Protected Overrides Function CreateToolCore(ByVal tool As System.Drawing.Design.ToolboxItem, ByVal x As Integer, _
        ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal hasLocation As Boolean, ByVal hasSize As Boolean) As System.ComponentModel.IComponent()

        Return MyBase.CreateToolCore(tool, x, y, width, height, hasLocation, hasSize)
    End Function

    ''' <summary>
    ''' Returning False for every control means the designer never accepts a control as a child of
    ''' the document.
    ''' </summary>
    Public Overrides Function CanParent(ByVal control As Windows.Forms.Control) As Boolean
        Return False

    End Function

    Protected Overrides Sub OnDragEnter(ByVal de As DragEventArgs)
        ' Refuse all drops onto the designed document.
        de.Effect = DragDropEffects.None
    End Sub

    Public Overrides ReadOnly Property Verbs() As System.ComponentModel.Design.DesignerVerbCollection
        Get
            ' m_DVC starts as Nothing and nothing in this class assigns it, so this designer
            ' offers no verbs.
            Return m_DVC
        End Get
    End Property

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

End Class

''' <summary>
''' Context menu strip whose key overrides skip the base ContextMenuStrip methods, so its own key
''' processing and the KeyDown, KeyUp and KeyPress events do not run.
''' </summary>
Public Class CustomContextMenuStrip
    Inherits ContextMenuStrip

    Public Sub New()
        MyBase.New()
    End Sub

    'If I prevent all key functionality in my designer now all I need is this for the context menu and all talking points  attached

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        e.Handled = False
    End Sub

    Protected Overrides Sub OnKeyUp(ByVal e As KeyEventArgs)
        e.Handled = False
    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        e.Handled = False
    End Sub

    ''' <summary>
    ''' With no character treated as input, typed characters are left to the normal dialog-character
    ''' processing instead of being handled by the strip.
    ''' </summary>
    Protected Overrides Function IsInputChar(ByVal charCode As Char) As Boolean
        Return False
    End Function

    Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
        Return False                                                    'prevent enter being hit in the designer causing a default MsgBox to load
    End Function
End Class

''' <summary>
''' Designer for a ToolStrip that follows the designer's selection. It paints the chosen top-level
''' menu item in highlight colours and opens or closes the overflow drop-down so the selected item
''' can be seen.
''' </summary>
Public Class CustomToolStripControlDesigner
    Inherits ControlDesigner

    Dim behaviorSvc As BehaviorService = Nothing
    ''' <summary>
    ''' As a WithEvents field, its SelectionChanged handler is attached only when GetService returns
    ''' a service. If none is found, the handler never runs.
    ''' </summary>
    Private WithEvents selectionService As ISelectionService = Nothing
    ''' <summary>
    ''' The one item currently painted in highlight colours. Its colours are reset and the field is
    ''' cleared when the highlight moves or the selection leaves menu items.
    ''' </summary>
    Dim previousSelection As ToolStripMenuItem

    Public Sub New()
    End Sub

    Private m_toolstrip As ToolStrip = Nothing

    Public Overrides Sub Initialize(ByVal component As System.ComponentModel.IComponent)
        Try
            MyBase.Initialize(component)

            selectionService = TryCast(GetService(GetType(ISelectionService)), ISelectionService)

            'set the reference to the behavior service.
            behaviorSvc = TryCast(Me.GetService(GetType(BehaviorService)), BehaviorService)

            ' This is how we allow the component this designer is associaed to be draggable
            EnableDragDrop(True)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try

    End Sub 'Initialize

    Protected Overrides Sub OnDragEnter(ByVal de As DragEventArgs)
        ' Refuse all drops onto the designed tool strip.
        de.Effect = DragDropEffects.None
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Setting the WithEvents field to Nothing detaches the handler, so the service no longer
        ' calls into a disposed designer.
        If disposing Then selectionService = Nothing
        MyBase.Dispose(disposing)
    End Sub

    Private Sub selectionService_SelectionChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles selectionService.SelectionChanged

        ' CheckIfItemSelected also shows or hides the overflow drop-down as a side effect, so it
        ' runs before any recolouring.
        If (CheckIfItemSelected() = True) Then

            Dim selectedMenuItem As ToolStripMenuItem = TryCast(Me.selectionService.PrimarySelection, ToolStripMenuItem)

            If (selectedMenuItem Is Nothing = False) Then
                If (previousSelection Is Nothing = False) Then
                    ' The old item is reset to SystemColors.Menu and MenuText, not to the colours
                    ' it had before it was highlighted.
                    previousSelection.BackColor = System.Drawing.SystemColors.Menu
                    previousSelection.ForeColor = System.Drawing.SystemColors.MenuText
                End If
                selectedMenuItem.BackColor = System.Drawing.SystemColors.MenuHighlight
                selectedMenuItem.ForeColor = System.Drawing.SystemColors.HighlightText
                previousSelection = selectedMenuItem
            Else
                ' The selection is an item of this strip but not a menu item, for example a
                ' button, so only the old highlight is removed.
                If (previousSelection Is Nothing = False) Then
                    previousSelection.BackColor = System.Drawing.SystemColors.Menu
                    previousSelection.ForeColor = System.Drawing.SystemColors.MenuText
                    previousSelection = Nothing
                End If
            End If
        Else
            Dim tsi As ToolStripMenuItem = TryCast(Me.selectionService.PrimarySelection, ToolStripMenuItem)
            ' The selection is not a menu item, for example the form itself, so the highlight is
            ' removed.
            If (tsi Is Nothing) Then
                If (previousSelection Is Nothing = False) Then
                    previousSelection.BackColor = System.Drawing.SystemColors.Menu
                    previousSelection.ForeColor = System.Drawing.SystemColors.MenuText
                    previousSelection = Nothing

                End If
            Else
                ' The selected menu item sits inside a drop-down. Its top-level ancestor is looked
                ' up, and previousSelection keeps its highlight on this path.
                Dim pm As ToolStripItem = GetWPullDownMenuParent(tsi)
                If (pm.Owner Is Me.MyToolStrip) Then

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recurses up OwnerItem until an item without an owner item is reached. Example: for File &gt;
    ''' Recent &gt; a.txt it returns File, and a top-level item returns itself.
    ''' </summary>
    Private Function GetWPullDownMenuParent(ByVal tsi As ToolStripItem) As ToolStripItem
        If (Not tsi.OwnerItem Is Nothing) Then
            Return GetWPullDownMenuParent(tsi.OwnerItem)
        End If
        Return tsi
    End Function

    ''' <summary>
    ''' Copies only Text and nested ToolStripMenuItem children, recursively. Tag of each copy points
    ''' at its source item, and other item kinds such as separators are skipped.
    ''' </summary>
    Private Function DuplicateToolStripMenuItem(ByVal tsi As ToolStripMenuItem) As ToolStripMenuItem

        Dim dupItem As New ToolStripMenuItem(tsi.Text)
        dupItem.Tag = tsi
        Dim obj As Object
        Dim tsmi As ToolStripMenuItem = Nothing
        For Each obj In tsi.DropDownItems
            tsmi = TryCast(obj, ToolStripMenuItem)
            If (tsmi Is Nothing = False) Then
                dupItem.DropDownItems.Add(DuplicateToolStripMenuItem(tsmi))
            End If
        Next

        Return dupItem
    End Function

    Public ReadOnly Property MyToolStrip() As ToolStrip
        Get
            ' The cast result is cached. If the control is not a ToolStrip the field stays
            ' Nothing, and the cast is retried on every call.
            If (m_toolstrip Is Nothing) Then m_toolstrip = TryCast(Me.Control, ToolStrip)
            Return m_toolstrip
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when the primary selection is a ToolStripItem whose Owner is this
    ''' designer's ToolStrip. Items inside drop-down menus have a drop-down as Owner and yield
    ''' False.
    ''' </summary>
    Private Function CheckIfItemSelected() As Boolean

        Dim tsi As ToolStripItem
        Dim SelectedItemIsCurrentOwner As Boolean = False
        Dim selectedItem As Object = Me.selectionService.PrimarySelection

        '----------Check for selected item and also set Overflow state ----------------

        tsi = TryCast(selectedItem, ToolStripItem)
        If (tsi Is Nothing = False) Then


            ' Overflow items keep the ToolStrip as Owner, and their Placement tells that they are
            ' shown in the overflow. The drop-down is opened only if the strip can overflow and it
            ' is not already visible.
            If (tsi.Placement = ToolStripItemPlacement.Overflow AndAlso tsi.Owner Is Me.MyToolStrip) Then

                If (Me.MyToolStrip.CanOverflow = True) Then
                    If (Me.MyToolStrip.OverflowButton.DropDown.Visible = False) Then
                        Me.MyToolStrip.OverflowButton.ShowDropDown()
                    End If
                End If

                ' If the item is in the overflow, show the dropdown
                SelectedItemIsCurrentOwner = True

            Else

                ' The overflow is closed only when the selection is not somewhere below it.
                ' Selecting a sub-item of a menu inside the overflow therefore keeps it open.
                If (Not ItemParentIsOverflow(tsi) AndAlso Me.MyToolStrip.OverflowButton.DropDown.Visible) Then
                    Me.MyToolStrip.OverflowButton.HideDropDown()
                End If


                If (tsi.Owner Is Me.MyToolStrip) Then
                    SelectedItemIsCurrentOwner = True
                End If
            End If
        End If
        Return SelectedItemIsCurrentOwner

    End Function

    ''' <summary>
    ''' Returns True if any drop-down above the item is a ToolStripOverflow. An item whose Owner is
    ''' not a drop-down, such as one on the strip itself, returns False.
    ''' </summary>
    Private Function ItemParentIsOverflow(ByVal item As ToolStripItem) As Boolean
        'Make sure the person hasn't stuck in twenty levels of drop-downs
        Dim ownerDropDown As ToolStripDropDown = TryCast(item.Owner, ToolStripDropDown)

        If ownerDropDown IsNot Nothing Then
            While ownerDropDown IsNot Nothing AndAlso Not TypeOf (ownerDropDown) Is ToolStripOverflow
                ' Cruise down to the root DropDown
                If ownerDropDown.OwnerItem IsNot Nothing Then
                    ' Each step moves from a drop-down to the strip that currently shows its owner
                    ' item. Example: an item in the drop-down of an overflowed menu item reaches
                    ' the ToolStripOverflow in one step.
                    ownerDropDown = TryCast(ownerDropDown.OwnerItem.GetCurrentParent(), ToolStripDropDown)
                Else
                    ' A drop-down with no owner item is the root, so the walk stops with Nothing
                    ' and the result is False.
                    ownerDropDown = Nothing
                End If
            End While
        End If

        Return TypeOf (ownerDropDown) Is ToolStripOverflow
    End Function


End Class

''' <summary>
''' Control designer whose only change is hiding Locked from the property grid.
''' </summary>
Public Class PanelControlDesigner
    Inherits ControlDesigner

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub PreFilterProperties(ByVal properties As System.Collections.IDictionary)
        MyBase.PreFilterProperties(properties)
        'do not show these
        properties.Remove("Locked")
    End Sub

End Class

''' <summary>
''' Adds nothing to ComponentDesigner, so components using it get the base behaviour unchanged.
''' </summary>
Public Class CustomComponentDesigner
    Inherits ComponentDesigner

End Class
