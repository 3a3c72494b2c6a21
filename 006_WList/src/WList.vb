' A list box widget that exposes its state to a host as named attributes and to the designer as a
' filtered property set. Most geometry, window-style and title attributes are forwarded to
' WidgetSharedLibrary with Me as the target. Selection is read and written only through the
' Selection property, which SelectedItem and SelectedItems wrap by building an
' IntegerOrIntegerArray. The VisibleProperties array drives both PropertyNames and the
' ICustomTypeDescriptor filtering. Selection changes made by the user are logged as a "SELECTION"
' event, except while Selection's setter is running or when the control was built with events
' turned off.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Windows.Forms
Imports WidgetControl
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System
Imports System.Drawing

''' <summary>
''' The toolbox shows the standard ListBox icon, and design-time behaviour comes from
''' CustomControlDesigner.
''' </summary>
<ToolboxBitmap(GetType(ListBox)), Designer(GetType(CustomControlDesigner))> _
Public Class WList
	Inherits ListBox
	Implements ICustomTypeDescriptor, IWidget, IGenericAttributes, IDialogAttributes

	''' <summary>
	''' When False, WList_SelectedIndexChanged logs nothing; only the Boolean constructor can change
	''' it.
	''' </summary>
	Private m_PassEvents As Boolean = True

	Private m_ID As Short = 0

	Private m_SysID As Short = 0

	''' <summary>
	''' Font handle passed along with the spec to WidgetManagement's font calls in FONTS; starts as
	''' IntPtr.Zero until a font is first assigned.
	''' </summary>
	Private m_hFont As IntPtr = IntPtr.Zero


	''' <summary>
	''' Serves both as the PropertyNames result and as the allow-list in FilterProperties, so a
	''' public property whose name is missing here does not appear in the property grid.
	''' </summary>
	Private VisibleProperties As String() = {"Background", "Border", "FontSize", "Columns", "Closeable", "Height", _
		"HelpFile", "HelpTopic", "InsideHeight", "InsideWidth", "ItemCount", "Items", "Maximizable", "Minimizable", _
		"Movable", "MultiSelect", "Pen", "Resizable", "Rows", "Selection", "Sensitive", "StackingOrder", "SystemMenu", _
		"SystemMenuCount", "SystemMenuEvent", "TabStop", "Title", "TopItem", "UserData", "Version", "Visible", "Width", "X", "Y", "Location", "Size", "Name"}


	Private m_helpFile As String = ""

	Private m_helpTopic As String = ""

	Private m_userData As String = ""

	''' <summary>
	''' Returned unchanged by the Version attribute.
	''' </summary>
	Private Const m_Version As String = "10.0"

	''' <summary>
	''' Visible reports this stored value in design mode, so setting Visible to False in the
	''' designer does not hide the control on the design surface.
	''' </summary>
	Private m_Visible As Boolean = True

	''' <summary>
	''' Set by the Selection setter so that the SelectedIndexChanged events its own changes raise
	''' are not logged as user selections.
	''' </summary>
	Private m_suspendSelEvent As Boolean = False

	Public Sub New()
		MyBase.New()
		Me.DoubleBuffered = True
		Me.BackColor = SystemColors.Window
	End Sub
	
	''' <summary>
	''' Passing False gives a list whose selection changes are never logged.
	''' </summary>
	Public Sub New(ByVal DoEvents As Boolean)
		MyBase.New()
		Me.m_PassEvents = DoEvents
		Me.DoubleBuffered = True
		Me.BackColor = SystemColors.Window
	End Sub

	''' <summary>
	''' IntegralHeight is turned off so the ListBox does not round its height to a whole number of
	''' rows; Title, Columns and Rows then get their starting values through the shared library.
	''' </summary>
	Public Sub Initialize() Implements IWidget.Initialize
		Me.IntegralHeight = False

		Me.Title = "List"

		Me.Columns = 10

		Me.Rows = 5
	End Sub

	''' <summary>
	''' FindForm returns the form that contains the control, which may be a form other than the
	''' direct parent.
	''' </summary>
	Private ReadOnly Property ImmediateParentForm() As Form
		Get
			Return FindForm()
		End Get
	End Property

	Public Property ID() As Short Implements IWidget.ID
		Get
			Return Me.m_ID
		End Get
		Set(ByVal Value As Short)
			Me.m_ID = Value
		End Set
	End Property

	Public Property SysID() As Short Implements IWidget.SysID
		Get
			Return Me.m_SysID
		End Get
		Set(ByVal Value As Short)
			Me.m_SysID = Value
		End Set
	End Property

	''' <summary>
	''' Default indexer, so list("Title") reads or writes an attribute by name through
	''' WidgetSharedLibrary.
	''' </summary>
	Default Public Property Attribute(ByVal name As String) As Object Implements IGenericAttributes.Attribute
		Get
			Return WidgetSharedLibrary.Attribute(Me, name)
		End Get
		Set(ByVal value As Object)
			WidgetSharedLibrary.Attribute(Me, name) = value
		End Set
	End Property

	Public ReadOnly Property AttributeType(ByVal name As String) As Type Implements IWidget.AttributeType
		Get
			Return WidgetSharedLibrary.AttributeType(Me, name)
		End Get
	End Property

	Public ReadOnly Property HasAttribute(ByVal name As String) As Boolean Implements IWidget.HasAttribute
		Get
			Return WidgetSharedLibrary.HasAttribute(Me, name)
		End Get
	End Property

	''' <summary>
	''' Returns the field's own array rather than a copy, so changing its elements also changes what
	''' FilterProperties allows.
	''' </summary>
	Public ReadOnly Property PropertyNames() As String() Implements IWidget.PropertyNames
		Get
			Return Me.VisibleProperties
		End Get
	End Property


	Public Shared ReadOnly Property CreatesWindow() As Boolean
		Get
			Return True
		End Get
	End Property

	Public Function AddToParent(ByVal parent As Object) As Errors _
	Implements IWidget.AddToParent

		Return Errors.ERR_BPLUS_NOTIMPLEMENTED
	End Function

	Public Shared ReadOnly Property WidgetName() As String
		Get
			Return "LIST"
		End Get
	End Property


	''' <summary>
	''' The getter rebuilds the spec from the stored handle; the setter creates a font from the spec
	''' and assigns it to Font.
	''' </summary>
	Public Property FONTS() As String
		Get
			Return WidgetManagement.WidgetGetFontSpec(m_hFont)
		End Get
		Set(ByVal Value As String)
			Me.Font = WidgetManagement.WidgetCreateFont(Value, m_hFont)
		End Set
	End Property

	''' <summary>
	''' Alias of FONTS that is listed in VisibleProperties, so the designer shows it while FONTS
	''' itself stays hidden.
	''' </summary>
	Public Property FontSize() As String
		Get
			Return FONTS
		End Get
		Set(ByVal Value As String)
			FONTS = Value
		End Set
	End Property

	''' <summary>
	''' Keeps a descriptor only if its name is in VisibleProperties, it is browsable, and it is not
	''' already in the result, so BackColor is dropped while Background is kept.
	''' </summary>
	Private Function FilterProperties(ByVal pdc As PropertyDescriptorCollection) As PropertyDescriptorCollection
		Dim visibleNames As List(Of String) = New List(Of String)()
		For Each prop As String In Me.VisibleProperties
			visibleNames.Add(prop)
		Next prop

		Dim filtered As PropertyDescriptorCollection = New PropertyDescriptorCollection(New PropertyDescriptor(){})
		For Each pd As PropertyDescriptor In pdc
			If visibleNames.Contains(pd.Name) AndAlso pd.IsBrowsable AndAlso Not filtered.Contains(pd) Then
				filtered.Add(pd)
			End If
		Next pd

		Return filtered
	End Function


	''' <summary>
	''' Each ICustomTypeDescriptor member passes noCustomTypeDesc = True so TypeDescriptor uses the
	''' default reflection data and does not call back into this class.
	''' </summary>
	Public Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
		Return TypeDescriptor.GetAttributes(Me, True)
	End Function

	Public Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
		Return TypeDescriptor.GetClassName(Me, True)
	End Function

	Public Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName
		Return TypeDescriptor.GetComponentName(Me, True)
	End Function

	Public Function GetConverter() As TypeConverter Implements ICustomTypeDescriptor.GetConverter
		Return TypeDescriptor.GetConverter(Me, True)
	End Function

	Public Function GetDefaultEvent() As EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent
		Return TypeDescriptor.GetDefaultEvent(Me, True)
	End Function

	Public Function GetDefaultProperty() As PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
		Return TypeDescriptor.GetDefaultProperty(Me, True)
	End Function

	Public Function GetEditor(ByVal editorBaseType As Type) As Object Implements ICustomTypeDescriptor.GetEditor
		Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
	End Function

	Public Overloads Function GetEvents(ByVal attributes() As Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
		Return TypeDescriptor.GetEvents(Me, attributes, True)
	End Function

	Public Overloads Function GetEvents() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
		Return TypeDescriptor.GetEvents(Me, True)
	End Function

	''' <summary>
	''' Both GetProperties overloads run through FilterProperties, so every property grid query sees
	''' only the allowed names.
	''' </summary>
	Public Overloads Function GetProperties(ByVal attributes() As Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
		Return FilterProperties(TypeDescriptor.GetProperties(Me, attributes, True))
	End Function

	Public Overloads Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
		Return FilterProperties(TypeDescriptor.GetProperties(Me, True))
	End Function

	''' <summary>
	''' Every descriptor is resolved against this instance.
	''' </summary>
	Public Function GetPropertyOwner(ByVal pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
		Return Me
	End Function

	Public Overloads Property Background() As System.Drawing.Color Implements IDialogAttributes.Background
		Get
			Return MyBase.BackColor()
		End Get
		Set(ByVal Value As System.Drawing.Color)
			MyBase.BackColor = Value
		End Set
	End Property

	''' <summary>
	''' Only Fixed3D reads back as True, so a FixedSingle border set elsewhere reports False; False
	''' always removes the border.
	''' </summary>
	Public Overloads Property Border() As Boolean Implements IDialogAttributes.Border
		Get
			Return (BorderStyle = BorderStyle.Fixed3D)
		End Get
		Set(ByVal Value As Boolean)
			If value Then
				BorderStyle = BorderStyle.Fixed3D
			Else
				BorderStyle = BorderStyle.None
			End If
		End Set
	End Property

	''' <summary>
	''' The getter reports real keyboard focus. The setter works in reverse: Focus = False sets
	''' ApplicationFocus to True on a ContainedForm parent, shows the form and focuses the list,
	''' while True hides the form and hands focus to the basic window.
	''' </summary>
	Public Overloads Property Focus() As Boolean Implements IGenericAttributes.Focus
		Get
			Return MyBase.Focused
		End Get
		Set(ByVal Value As Boolean)
			Dim cf As ContainedForm = TryCast(ImmediateParentForm, ContainedForm)
			If cf IsNot Nothing Then
				cf.ApplicationFocus = Not Value
			End If

			If (Not value) Then
				ImmediateParentForm.Show()
				MyBase.Focus()
			Else
				ImmediateParentForm.Hide()
				WidgetManagement.BPW_FocusHTBasicWindow()
			End If
		End Set
	End Property


	''' <summary>
	''' Height, Width, X and Y are all handled by the shared library's dialog geometry rather than
	''' the Control members they overload.
	''' </summary>
	Public Overloads Property Height() As Integer Implements IDialogAttributes.Height
		Get
			Return WidgetSharedLibrary.DialogHeight(Me)
		End Get
		Set(ByVal value As Integer)
			WidgetSharedLibrary.DialogHeight(Me) = value
		End Set
	End Property

	Public Property HelpFile() As String Implements IGenericAttributes.HelpFile
		Get
			Return Me.m_helpFile
		End Get
		Set(ByVal Value As String)
			Me.m_helpFile = Value
		End Set
	End Property

	Public Property HelpTopic() As String Implements IGenericAttributes.HelpTopic
		Get
			Return Me.m_helpTopic
		End Get
		Set(ByVal Value As String)
			Me.m_helpTopic = Value
		End Set
	End Property

	''' <summary>
	''' For a widget IsLevel0Widget accepts, the parent form's client height is returned instead of
	''' the list's own client height.
	''' </summary>
	Public Overloads ReadOnly Property InsideHeight() As Integer Implements IGenericAttributes.InsideHeight
		Get
			Dim iht As Integer = Me.ClientSize.Height

			If WidgetSharedLibrary.IsLevel0Widget(Me) Then
				iht = ImmediateParentForm.ClientSize.Height
			End If

			Return iht
		End Get
	End Property

	Public Overloads ReadOnly Property InsideWidth() As Integer Implements IGenericAttributes.InsideWidth
		Get
			Dim iwd As Integer = Me.ClientSize.Width

			If WidgetSharedLibrary.IsLevel0Widget(Me) Then
				iwd = ImmediateParentForm.ClientSize.Width
			End If

			Return iwd
		End Get
	End Property

	''' <summary>
	''' Always reads False, and the setter discards the value.
	''' </summary>
	Public Property RestoreScreen() As Boolean Implements IGenericAttributes.RestoreScreen
		Get
			Return False
		End Get
		Set
		End Set
	End Property

	''' <summary>
	''' The value is the control's index in the parent's Controls collection, where 0 is the front
	''' of the z-order. With no parent, Return Nothing converts to 0 for an Integer, so a parentless
	''' list reads the same as the frontmost child.
	''' </summary>
	Public Overloads Property StackingOrder() As Integer Implements IGenericAttributes.StackingOrder
		Get
			If Me.Parent IsNot Nothing AndAlso Me.Parent.Controls IsNot Nothing Then
				Return Me.Parent.Controls.IndexOf(Me)
			End If
			Return Nothing
		End Get
		Set(ByVal Value As Integer)
			If Me.Parent IsNot Nothing AndAlso Me.Parent.Controls IsNot Nothing Then
				Me.Parent.Controls.SetChildIndex(Me, Value)
			End If
		End Set
	End Property

	Public Property UserData() As String Implements IGenericAttributes.UserData
		Get
			Return Me.m_userData
		End Get
		Set(ByVal value As String)
			Me.m_userData = value
		End Set
	End Property

	Public ReadOnly Property Version() As String Implements IGenericAttributes.Version
		Get
			Return m_Version
		End Get
	End Property

	''' <summary>
	''' At run time the getter returns the base Visible, which is also False while any parent is
	''' hidden. The setter always stores the value but forwards it only outside design mode.
	''' </summary>
	Public Overloads Property Visible() As Boolean Implements IGenericAttributes.Visible
		Get
			If Me.DesignMode Then
				Return Me.m_Visible
			Else
				Return MyBase.Visible
			End If
		End Get
		Set(ByVal Value As Boolean)
			Me.m_Visible = Value
			If Not Me.DesignMode Then
				WidgetSharedLibrary.Visible(Me) = Value
			End If
		End Set
	End Property

	Public Overloads Property Width() As Integer Implements IDialogAttributes.Width
		Get
			Return WidgetSharedLibrary.DialogWidth(Me)
		End Get
		Set(ByVal Value As Integer)
			WidgetSharedLibrary.DialogWidth(Me) = Value
		End Set
	End Property

	''' <summary>
	''' Built from Width and Height, so both go through the shared dialog geometry, and the width is
	''' set before the height.
	''' </summary>
	Public Overloads Property Size() As System.Drawing.Size
		Get
			Return New Size(Me.Width, Me.Height)
		End Get
		Set(ByVal Value As System.Drawing.Size)
			Me.Width = Value.Width
			Me.Height = Value.Height
		End Set
	End Property

	Public Overloads Property X() As Integer Implements IDialogAttributes.X
		Get
			Return WidgetSharedLibrary.DialogX(Me)
		End Get
		Set(ByVal value As Integer)
			WidgetSharedLibrary.DialogX(Me) = value
		End Set
	End Property

	Public Overloads Property Y() As Integer Implements IDialogAttributes.Y
		Get
			Return WidgetSharedLibrary.DialogY(Me)
		End Get
		Set(ByVal value As Integer)
			WidgetSharedLibrary.DialogY(Me) = value
		End Set
	End Property

	Public Overloads Property Maximizable() As Boolean Implements IDialogAttributes.Maximizable
		Get
			Return WidgetSharedLibrary.Maximizable(Me)
		End Get
		Set(ByVal Value As Boolean)
			WidgetSharedLibrary.Maximizable(Me) = Value
		End Set
	End Property

	Public Overloads Property Minimizable() As Boolean Implements IDialogAttributes.Minimizable
		Get
			Return WidgetSharedLibrary.Minimizable(Me)
		End Get
		Set(ByVal Value As Boolean)
			WidgetSharedLibrary.Minimizable(Me) = Value
		End Set
	End Property

	Public Overloads Property Movable() As Boolean Implements IDialogAttributes.Movable
		Get
			Return WidgetSharedLibrary.Movable(Me)
		End Get
		Set(ByVal Value As Boolean)
			WidgetSharedLibrary.Movable(Me) = Value
		End Set
	End Property

	Public Overloads Property Resizable() As Boolean Implements IDialogAttributes.Resizable
		Get
			Return WidgetSharedLibrary.Resizable(Me)
		End Get
		Set(ByVal Value As Boolean)
			WidgetSharedLibrary.Resizable(Me) = Value
		End Set
	End Property

	Public Overloads Property SystemMenu() As String() Implements IDialogAttributes.SystemMenu
		Get
			Return WidgetSharedLibrary.SystemMenu(Me)
		End Get
		Set(ByVal value As String())
			WidgetSharedLibrary.SystemMenu(Me) = value
		End Set
	End Property

	''' <summary>
	''' Single-string view of the system menu: the getter returns the first entry or an empty
	''' string, and the setter replaces the whole menu, so assigning "Close" leaves the one-entry
	''' array {"Close"}.
	''' </summary>
	Public Overloads Property S_SYS_MENU() As String Implements IDialogAttributes.S_SYS_MENU
		Get
			If SystemMenu.Length = 0 Then
				Return String.Empty
			End If

			Return SystemMenu(0)
		End Get
		Set(ByVal Value As String)
			Dim menu_list As New List(Of String)()

			menu_list.Add(Value)

			SystemMenu = menu_list.ToArray()
		End Set
	End Property

	''' <summary>
	''' Array view, identical to SystemMenu.
	''' </summary>
	Public Overloads Property A_SYS_MENU() As String() Implements IDialogAttributes.A_SYS_MENU
		Get
			Return SystemMenu
		End Get
		Set(ByVal Value As String())
			SystemMenu = Value
		End Set
	End Property

	Public Overloads ReadOnly Property SystemMenuCount() As Integer Implements IDialogAttributes.SystemMenuCount
		Get
			Return WidgetSharedLibrary.SystemMenuCount(Me)
		End Get
	End Property

	Public Overloads ReadOnly Property SystemMenuEvent() As Integer Implements IDialogAttributes.SystemMenuEvent
		Get
			Return WidgetSharedLibrary.SystemMenuEvent(Me)
		End Get
	End Property

	Public Overloads Property Title() As String Implements IDialogAttributes.Title
		Get
			Return WidgetSharedLibrary.DialogTitle(Me)
		End Get
		Set(ByVal value As String)
			WidgetSharedLibrary.DialogTitle(Me) = value
		End Set
	End Property

	''' <summary>
	''' Stored through DialogColumns; this does not touch the ListBox's MultiColumn or ColumnWidth.
	''' </summary>
	Public Property Columns() As Integer
		Get
			Return WidgetSharedLibrary.DialogColumns(Me)
		End Get
		Set(ByVal Value As Integer)
			WidgetSharedLibrary.DialogColumns(Me) = Value
		End Set
	End Property

	Public Property Closeable() As Boolean
		Get
			Return WidgetSharedLibrary.Closable(Me)
		End Get
		Set(ByVal Value As Boolean)
			WidgetSharedLibrary.Closable(Me) = Value
		End Set
	End Property

	Public ReadOnly Property ItemCount() As Integer
		Get
			Return MyBase.Items.Count
		End Get
	End Property

	''' <summary>
	''' The getter copies the items into a new array, so editing the returned array does not change
	''' the list. The setter clears first, so assigning an empty array empties the list.
	''' </summary>
	Public Shadows Property Items() As String()
		Get
			Dim its As List(Of String) = New List(Of String)()

			Dim s As String

			For Each s In MyBase.Items
				its.Add(s)
			Next s

			Return its.ToArray()
		End Get
		Set(ByVal Value As String())
			MyBase.Items.Clear()
			MyBase.Items.AddRange(Value)
		End Set
	End Property

	''' <summary>
	''' Only MultiExtended reads as True, so a MultiSimple mode set elsewhere reports False;
	''' assigning False switches to single selection.
	''' </summary>
	Public Overloads Property MultiSelect() As Boolean
		Get
			Return (MyBase.SelectionMode = SelectionMode.MultiExtended)
		End Get
		Set(ByVal Value As Boolean)
			If Value Then
				MyBase.SelectionMode = SelectionMode.MultiExtended
			Else
				MyBase.SelectionMode = SelectionMode.One
			End If
		End Set
	End Property

	''' <summary>
	''' Maps to ForeColor and is edited in the designer with a pen colour editor and a colour-name
	''' converter.
	''' </summary>
	<Editor(GetType(PhysicalPenColorUITypeEditor), GetType(UITypeEditor)), CategoryAttribute("Appearance"), TypeConverter(GetType(ColorNameTypeConverter))> _
	Public Overloads Property Pen() As System.Drawing.Color
		Get
			Return MyBase.ForeColor
		End Get
		Set(ByVal Value As System.Drawing.Color)
			MyBase.ForeColor = Value
		End Set
	End Property


	Public Property Rows() As Integer
		Get
			Return WidgetSharedLibrary.DialogRows(Me)
		End Get
		Set(ByVal Value As Integer)
			WidgetSharedLibrary.DialogRows(Me) = Value
		End Set
	End Property

	''' <summary>
	''' In multi-select mode the getter returns one flag per item (1 = selected), so 4 items with
	''' indices 1 and 3 selected give {0,1,0,1}. Otherwise it returns SelectedIndex, which is -1
	''' when nothing is selected.
	''' </summary>
	Public Property Selection() As IntegerOrIntegerArray
		Get
			Dim selData As IntegerOrIntegerArray = New IntegerOrIntegerArray()

			If MultiSelect Then
				Dim sels As List(Of Integer) = New List(Of Integer)()

				For i As Integer = 0 To MyBase.Items.Count - 1
					If SelectedIndices.Contains(i) Then
						sels.Add(1)
					Else
						sels.Add(0)
					End If
				Next i

				selData.a = sels.ToArray()
			Else
				selData.n = MyBase.SelectedIndex
			End If

			Return selData
		End Get
		Set(ByVal Value As IntegerOrIntegerArray)
			' The Finally clause clears the suppression flag even after the early Returns, so
			' later user selections are still logged.
			Try
				Me.m_suspendSelEvent = True
				' The value's t field picks the form; any type other than Integer is handled as
				' the flag array. A form that does not match MultiSelect is reported as
				' IMPROPER_ATTRIBUTE_USE, and the selection is left unchanged.
				If Value.t Is GetType(Integer) Then
					If MultiSelect Then
						WidgetManagement.Report_Error(Errors.IMPROPER_ATTRIBUTE_USE)
						Return
					End If

					SelectedIndex = value.n
				Else
					If Not MultiSelect Then
						WidgetManagement.Report_Error(Errors.IMPROPER_ATTRIBUTE_USE)
						Return
					End If
					' Array position is the item index and any nonzero flag selects it, so
					' {0,1,0,1} selects items 1 and 3 and clears the rest.
					SelectedIndices.Clear()
					For n As Integer = 0 To Value.a.Length - 1
						If value.a(n) <> 0 Then
							SelectedIndices.Add(n)
						End If
					Next
				End If
			Finally
				Me.m_suspendSelEvent = False
			End Try
		End Set
	End Property

	''' <summary>
	''' In multi-select mode the getter reports IMPROPER_ATTRIBUTE_USE and returns 0. The setter
	''' tags the value as Integer so Selection takes the single-index path.
	''' </summary>
	Public Shadows Property SelectedItem() As Integer
		Get
			Dim selData As IntegerOrIntegerArray = Me.Selection

			If MultiSelect Then
				WidgetManagement.Report_Error(Errors.IMPROPER_ATTRIBUTE_USE)
				Return 0
			End If

			Return selData.n
		End Get
		Set(ByVal Value As Integer)
			Dim selData As IntegerOrIntegerArray = New IntegerOrIntegerArray()

			selData.n = Value

			selData.t = GetType(Integer)

			Me.Selection = selData
		End Set
	End Property

	''' <summary>
	''' Returns the per-item flag array, not a list of indices; in single-select mode it reports an
	''' error and returns an empty array. The setter tags the value as Integer() so Selection takes
	''' the array path.
	''' </summary>
	Public Shadows Property SelectedItems() As Integer()
		Get
			Dim selData As IntegerOrIntegerArray = Me.Selection

			Dim sels As List(Of Integer) = New List(Of Integer)()

			If MultiSelect Then
				Dim sel As Integer

				For Each sel In selData.a
					sels.Add(sel)
				Next
			Else
				WidgetManagement.Report_Error(Errors.IMPROPER_ATTRIBUTE_USE)
			End If

			Return sels.ToArray()
		End Get
		Set(ByVal Value As Integer())
			Dim selData As IntegerOrIntegerArray = New IntegerOrIntegerArray()

			selData.a = Value

			selData.t = GetType(Integer())

			Me.Selection = selData
		End Set
	End Property

	Private m_sensitive As Boolean = True

	''' <summary>
	''' Kept in its own field, so the getter returns the last value assigned here even if Enabled
	''' was changed directly.
	''' </summary>
	Public Property Sensitive() As Boolean
		Get
			Return m_sensitive
		End Get
		Set(ByVal Value As Boolean)
			m_sensitive = Value
			Me.Enabled = m_sensitive
		End Set
	End Property

	''' <summary>
	''' Accepts only 0 through ItemCount - 1, so an empty list rejects every value with
	''' INDEX_OUT_OF_RANGE.
	''' </summary>
	Public Property TopItem() As Integer
		Get
			Return MyBase.TopIndex
		End Get
		Set(ByVal Value As Integer)
			If Value < 0 Or Value >= ItemCount Then
				WidgetManagement.Report_Error(Errors.INDEX_OUT_OF_RANGE)
				Return
			End If

			MyBase.TopIndex = Value
		End Set
	End Property

	''' <summary>
	''' Logs a selection only for changes outside the Selection setter. A change to index -1, such
	''' as clearing the selection, is ignored, and nothing is logged when events are turned off.
	''' </summary>
	Private Sub WList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.SelectedIndexChanged
		If Me.m_suspendSelEvent Then
			Return
		End If
		If MyBase.SelectedIndex < 0 Then
			Return
		End If

		If m_PassEvents Then
			WidgetManagement.BPW_log_event(Me, 0, "SELECTION")
		End If
	End Sub

	''' <summary>
	''' Matches KeyData exactly, so F1 pressed with a modifier such as Shift does not open help; the
	''' WidgetManagement setting must also allow it.
	''' </summary>
	Private Sub WList_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyDown
		If e.KeyData = Keys.F1 AndAlso WidgetManagement.ShowContextHelpOnF1() Then
			WidgetSharedLibrary.ShowContextHelp(Me, WidgetName)
		End If
	End Sub

	''' <summary>
	''' Right-click opens the same context help when WidgetManagement enables it.
	''' </summary>
	Private Sub WList_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.MouseClick
		If e.Button = MouseButtons.Right AndAlso WidgetManagement.ShowContextHelpOnRightClick() Then
			WidgetSharedLibrary.ShowContextHelp(Me, WidgetName)
		End If
	End Sub

	''' <summary>
	''' Hidden from the property grid. The getter first copies a non-empty site name into the base
	''' Name so designer renames are reflected, and the setter pushes the new name back to the site.
	''' </summary>
	<Browsable(False)> _
	Public Shadows Property Name() As String
		Get
			If Me.Site IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.Site.Name) Then
				MyBase.Name = Me.Site.Name
			End If
			Return MyBase.Name
		End Get
		Set(ByVal Value As String)
			MyBase.Name = Value
			If Me.Site IsNot Nothing Then
				Me.Site.Name = Value
			End If
		End Set
	End Property
End Class
