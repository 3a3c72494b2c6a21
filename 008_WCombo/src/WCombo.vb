' Wraps the Windows Forms combo box as a scripted dialog widget. It exposes a fixed set of named
' attributes, and it hands most geometry, window and menu attributes to WidgetSharedLibrary,
' passing itself as the target. The property grid shows only the names in VisibleProperties,
' because the ICustomTypeDescriptor methods pass every property list through FilterProperties.
' Selection changes, key presses and Return are reported to WidgetManagement.BPW_log_event as
' SELECTION, KEYSTROKE and RETURN codes, unless the control was built with event passing turned
' off. Items are owner-drawn so that ListBackground and ListPen can colour the list, and each
' drop-down shows or hides the list's vertical scroll bar through user32.
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Design
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Imports WidgetControl


<System.Drawing.ToolboxBitmap(GetType(ComboBox)), Global.System.ComponentModel.Designer(GetType(CustomControlDesigner))> _
Public Class WCombo
    Inherits System.Windows.Forms.ComboBox
    Implements System.ComponentModel.ICustomTypeDescriptor
    Implements WidgetControl.IWidget
    Implements WidgetControl.IGenericAttributes
    Implements WidgetControl.IDialogAttributes

    ''' <summary>
    ''' Only the constructor sets this flag. When it is False, the KeyPress, KeyUp and
    ''' SelectedValueChanged handlers log nothing, while the help handlers still run.
    ''' </summary>
    Private m_PassEvents As Boolean = True
    Private m_ID As Short = 0
    Private m_SysID As Short = 0
    Private m_hFont As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' This one array drives both PropertyNames and FilterProperties. Entries must match the public
    ''' property names exactly, because List(Of String).Contains compares them case-sensitively, and
    ''' any property left out of it disappears from the property grid.
    ''' </summary>
    Private VisibleProperties As String() = {"Background", "Border", "Closeable", "FontSize", "Columns", "DropDownButton", _
         "Editable", "Height", "HelpFile", "HelpTopic", "InsideHeight", "InsideWidth", _
         "ItemCount", "Items", "ListBackground", "ListPen", "Maximizable", "Minimizable", _
         "Movable", "Pen", "Resizable", "Rows", "Scrollbar", "Selection", "Sensitive", "ShowList", _
         "StackingOrder", "SystemMenu", "SystemMenuCount", "SystemMenuEvent", "TabStop", "Text", _
         "Title", "UserData", "Version", "Visible", "Width", "X", "Y", "Location", "Size", "Name"}

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Passing False creates a combo that never forwards selection or keystroke events to the event
    ''' log.
    ''' </summary>
    Public Sub New(ByVal DoEvents As Boolean)
        MyBase.New()
        m_PassEvents = DoEvents
    End Sub

    ''' <summary>
    ''' The window style is read when the handle is created. Changing Scrollbar afterwards does not
    ''' reach this code unless the handle is recreated, but the DropDown handler applies the setting
    ''' again on every drop-down.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            Dim cpar As CreateParams = MyBase.CreateParams

            ' Control Scroll Bars
            If Scrollbar = False Then
                ' The And mask clears the single &H00200000 style bit and keeps every other bit of
                ' the base style.
                cpar.Style = cpar.Style And &HFFDFFFFF
            End If

            Return cpar
        End Get
    End Property
    ''' <summary>
    ''' Owner draw must be on for WCombo_DrawItem to run at all. Rows = 5 sets DropDownHeight to
    ''' five item heights, so an ItemHeight of 13 gives 65 pixels.
    ''' </summary>
    Public Sub Initialize() Implements WidgetControl.IWidget.Initialize
        DrawMode = DrawMode.OwnerDrawFixed
        DoubleBuffered = True
        FlatStyle = Windows.Forms.FlatStyle.Standard
        Title = "Combo"
        Columns = 10
        Rows = 5

    End Sub

    '===========================================================================
    'Changes to satisfy new form standards --- DO NOT MODIFY
    Private ReadOnly Property ImmediateParentForm() As Form
        Get
            ' FindForm returns the nearest Form among the ancestors, or Nothing when the combo is
            ' not on a form. Focus and InsideHeight/InsideWidth dereference this result, so they
            ' expect the combo to be placed on a form.
            Return FindForm()
        End Get
    End Property

    ''' <summary>
    ''' The Visible value kept for design time, so that the designer never hides the control while
    ''' it is being edited.
    ''' </summary>
    Private m_Visible As Boolean = True

    '=========================================================================
    '
    ' Generic Attributes
    '
    '=========================================================================
    Public Property ID() As Short Implements WidgetControl.IGenericAttributes.ID
        Get
            Return m_ID
        End Get
        Set(ByVal value As Short)
            m_ID = value
        End Set
    End Property
    Public Property SysID() As Short Implements WidgetControl.IGenericAttributes.SysID
        Get
            Return m_SysID
        End Get
        Set(ByVal value As Short)
            m_SysID = value
        End Set
    End Property
    ''' <summary>
    ''' Attribute access by name: both the get and the set pass this control and the name to
    ''' WidgetSharedLibrary, which resolves the attribute.
    ''' </summary>
    Public Property Attribute(ByVal name As String) As Object Implements WidgetControl.IGenericAttributes.Attribute
        Get
            Return WidgetSharedLibrary.Attribute(Me, name)
        End Get
        Set(ByVal value As Object)
            WidgetSharedLibrary.Attribute(Me, name) = value
        End Set
    End Property

    Public ReadOnly Property AttributeType(ByVal name As String) As System.Type Implements WidgetControl.IGenericAttributes.AttributeType
        Get
            Return WidgetSharedLibrary.AttributeType(Me, name)
        End Get
    End Property
    Public ReadOnly Property HasAttribute(ByVal name As String) As Boolean Implements WidgetControl.IGenericAttributes.HasAttribute
        Get
            Return WidgetSharedLibrary.HasAttribute(Me, name)
        End Get
    End Property
    ''' <summary>
    ''' The getter returns the VisibleProperties field itself, so a caller that writes into the
    ''' array also changes what FilterProperties lets through.
    ''' </summary>
    Public ReadOnly Property PropertyNames() As String() Implements WidgetControl.IGenericAttributes.PropertyNames
        Get
            Return VisibleProperties
        End Get
    End Property
    ''' <summary>
    ''' Shared and fixed at True, so it can be queried without an instance.
    ''' </summary>
    Public Shared ReadOnly Property CreatesWindow() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' No parent is ever accepted; every call reports ERR_BPLUS_NOTIMPLEMENTED.
    ''' </summary>
    Public Function AddToParent(ByVal parent As Object) As WidgetControl.Errors Implements WidgetControl.IWidget.AddToParent
        Return Errors.ERR_BPLUS_NOTIMPLEMENTED
    End Function

    Public Shared ReadOnly Property WidgetName() As String
        Get
            Return "Combo"
        End Get
    End Property

    '=========================================================================
    '
    ' Generic Attributes
    '
    '=========================================================================

    ' Fonts
    Public Property FONTS() As String
        Get
            ' The font specification is built from the stored font handle m_hFont, and the setter
            ' assigns the Font that WidgetManagement creates from the specification string.
            Return WidgetManagement.WidgetGetFontSpec(m_hFont)
        End Get
        Set(ByVal value As String)
            Font = WidgetManagement.WidgetCreateFont(value, m_hFont)
        End Set
    End Property

    ''' <summary>
    ''' A plain alias of FONTS. Only this name is listed in VisibleProperties, so the property grid
    ''' shows FontSize and hides FONTS.
    ''' </summary>
    Public Property FontSize() As String
        Get
            Return FONTS
        End Get
        Set(ByVal value As String)
            FONTS = value
        End Set
    End Property

    ' This function controls the properties that show up in the property grid
    Private Function FilterProperties(ByVal pdc As PropertyDescriptorCollection) As PropertyDescriptorCollection
        ' Copies the allowed names into a list, then keeps each incoming descriptor whose name is
        ' listed and which is browsable. A listed name still drops out when its descriptor is
        ' marked non-browsable.
        Dim propsList As List(Of String) = New List(Of String)()
        Dim prop As String
        For Each prop In VisibleProperties
            propsList.Add(prop)
        Next prop

        ' create a new PropertyDescriptorCollection that contains only those properties from propsList
        Dim newProps As PropertyDescriptorCollection = New PropertyDescriptorCollection(New PropertyDescriptor(-1) {})
        Dim pd As PropertyDescriptor

        For Each pd In pdc
            ' The Contains check keeps a descriptor from being added twice when the source
            ' collection repeats it.
            If propsList.Contains(pd.Name) AndAlso pd.IsBrowsable AndAlso Not newProps.Contains(pd) Then
                newProps.Add(pd)
            End If
        Next pd

        Return newProps
    End Function

    ' The following functions are inherited from ICustomTypeDescriptor.  We implement them
    ' by just calling the TypeDescriptor default implementation.

    Public Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
        ' Passing True as noCustomTypeDesc stops TypeDescriptor from calling back into this
        ' ICustomTypeDescriptor. Without it, each of these methods would recurse into itself.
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

    Public Overloads Function GetProperties(ByVal attributes() As Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        ' Both GetProperties overloads take the standard descriptor list and narrow it through
        ' FilterProperties. This is the single point where the property grid's contents are
        ' limited.
        Return FilterProperties(TypeDescriptor.GetProperties(Me, attributes, True))
    End Function

    Public Overloads Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        Return FilterProperties(TypeDescriptor.GetProperties(Me, True))
    End Function

    Public Function GetPropertyOwner(ByVal pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
        ' Every property descriptor resolves to this control as its owner.
        Return Me
    End Function

    Public Property Background() As System.Drawing.Color Implements WidgetControl.IDialogAttributes.Background
        Get
            Return BackColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            BackColor = value
        End Set
    End Property
    Private m_border As Boolean = True
    ''' <summary>
    ''' The getter reads FlatStyle rather than m_border, so any style other than Standard, such as
    ''' Popup set elsewhere, reads back as False.
    ''' </summary>
    Public Property Border() As Boolean Implements WidgetControl.IDialogAttributes.Border
        Get
            Return FlatStyle = FlatStyle.Standard
        End Get
        Set(ByVal value As Boolean)
            m_border = value
            If value Then
                FlatStyle = FlatStyle.Standard
            Else
                FlatStyle = FlatStyle.Flat
            End If
        End Set
    End Property
    ''' <summary>
    ''' Shadows the inherited Focus method, which is why the setter reaches it as MyBase.Focus().
    ''' Setting False shows the parent form and focuses the combo. Setting True hides the form and
    ''' moves focus to the window that WidgetManagement.BPW_FocusHTBasicWindow selects.
    ''' </summary>
    Public Property Focus() As Boolean Implements WidgetControl.IGenericAttributes.Focus
        Get
            Return Focused
        End Get
        Set(ByVal value As Boolean)
            ' TryCast yields Nothing for any form that is not a ContainedForm, and in that case
            ' the ApplicationFocus flag is left untouched.
            Dim oContainedForm As ContainedForm = TryCast(ImmediateParentForm, ContainedForm)
            If Not oContainedForm Is Nothing Then
                oContainedForm.ApplicationFocus = Not value
            End If
            If Not value Then
                ImmediateParentForm.Show()
                MyBase.Focus()
            Else
                ImmediateParentForm.Hide()
                WidgetManagement.BPW_FocusHTBasicWindow()
            End If
        End Set
    End Property


    ''' <summary>
    ''' Height, like Width, X and Y below, is routed through WidgetSharedLibrary's dialog geometry
    ''' rather than the base control's own size members.
    ''' </summary>
    Public Property Height() As Integer Implements WidgetControl.IDialogAttributes.Height
        Get
            Return WidgetSharedLibrary.DialogHeight(Me)
        End Get
        Set(ByVal value As Integer)
            WidgetSharedLibrary.DialogHeight(Me) = value
        End Set
    End Property

    Public Property HelpFile() As String Implements WidgetControl.IGenericAttributes.HelpFile
        Get
            Return m_helpFile
        End Get
        Set(ByVal value As String)
            m_helpFile = value
        End Set
    End Property
    ' ++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Private m_helpFile As String = ""
    '--------------------------------------------------------------------------
    Public Property HelpTopic() As String Implements WidgetControl.IGenericAttributes.HelpTopic
        Get
            Return m_helpTopic
        End Get
        Set(ByVal value As String)
            m_helpTopic = value
        End Set
    End Property
    '--------------------------------------------------------------------------
    ' ++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Private m_helpTopic As String = ""

    ''' <summary>
    ''' For a level-0 widget the parent form's client height is reported in place of the combo's
    ''' own; InsideWidth follows the same rule for width.
    ''' </summary>
    Public ReadOnly Property InsideHeight() As Integer Implements WidgetControl.IGenericAttributes.InsideHeight
        Get
            Dim h As Integer = ClientSize.Height
            If WidgetSharedLibrary.IsLevel0Widget(Me) Then
                h = ImmediateParentForm.ClientSize.Height
            End If

            Return h
        End Get
    End Property

    Public ReadOnly Property InsideWidth() As Integer Implements WidgetControl.IGenericAttributes.InsideWidth
        Get
            Dim w As Integer = ClientSize.Width
            If WidgetSharedLibrary.IsLevel0Widget(Me) Then
                w = ImmediateParentForm.ClientSize.Width
            End If

            Return w
        End Get
    End Property

    ''' <summary>
    ''' Always reads False, and the setter discards its value.
    ''' </summary>
    Public Property RestoreScreen() As Boolean Implements WidgetControl.IGenericAttributes.RestoreScreen
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public Property StackingOrder() As Integer Implements WidgetControl.IGenericAttributes.StackingOrder
        Get
            ' With no parent, the getter ends without a Return, so VB returns 0, and the setter
            ' does nothing.
            If Parent IsNot Nothing AndAlso Parent.Controls IsNot Nothing Then
                ' The index is the position in the parent's Controls collection, which is also the
                ' z-order: index 0 is the front-most control.
                Return Parent.Controls.IndexOf(Me)
            End If
        End Get
        Set(ByVal value As Integer)
            If Parent IsNot Nothing Then
                ' SetChildIndex reorders the parent's collection, so it also shifts the indexes
                ' that sibling controls report.
                Me.Parent.Controls.SetChildIndex(Me, value)
            End If
        End Set
    End Property

    ' ++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '--------------------------------------------------------------------------
    Private m_userData As String = ""
    ' ++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Public Property UserData() As String Implements WidgetControl.IGenericAttributes.UserData
        Get
            Return m_userData
        End Get
        Set(ByVal value As String)
            m_userData = value
        End Set
    End Property
    ''' <summary>
    ''' The version string is fixed; Version only returns it.
    ''' </summary>
    Private Const m_Version As String = "10.0"
    Public ReadOnly Property Version() As String Implements WidgetControl.IGenericAttributes.Version
        Get
            Return m_Version
        End Get
    End Property
    ''' <summary>
    ''' At design time both get and set use m_Visible, so the designer keeps drawing the control. At
    ''' run time the getter returns the base Visible, which also reads False when an ancestor is
    ''' hidden.
    ''' </summary>
    Public Shadows Property Visible() As Boolean Implements WidgetControl.IGenericAttributes.Visible
        Get
            If DesignMode Then
                Return m_Visible
            End If
            Return MyBase.Visible

        End Get
        Set(ByVal value As Boolean)
            m_Visible = value
            If Not DesignMode Then
                WidgetSharedLibrary.Visible(Me) = value
            End If
        End Set
    End Property
    Public Property Width() As Integer Implements WidgetControl.IDialogAttributes.Width
        Get
            Return WidgetSharedLibrary.DialogWidth(Me)
        End Get
        Set(ByVal value As Integer)
            WidgetSharedLibrary.DialogWidth(Me) = value
        End Set
    End Property
    ''' <summary>
    ''' Size is built from the dialog Width and Height properties, not from the base control size.
    ''' The setter applies the width first and then the height.
    ''' </summary>
    Public Overloads Property Size() As System.Drawing.Size
        Get
            Return New System.Drawing.Size(Width, Height)
        End Get
        Set(ByVal value As System.Drawing.Size)

            Width = value.Width
            Height = value.Height

        End Set
    End Property
    ''' <summary>
    ''' The getter first copies a non-empty Site.Name into the base Name, so a rename made in the
    ''' designer is visible here. The setter writes the name to both places.
    ''' </summary>
    <Browsable(False)> Public Shadows Property Name() As String
        Get
            If Not Site Is Nothing Then
                If Not String.IsNullOrEmpty(Site.Name) Then
                    MyBase.Name = Site.Name
                End If
            End If
            Return MyBase.Name
        End Get
        Set(ByVal value As String)
            MyBase.Name = value
            If Not Site Is Nothing Then
                Site.Name = value
            End If
        End Set
    End Property


    Public Property X() As Integer Implements WidgetControl.IDialogAttributes.X
        Get
            Return WidgetSharedLibrary.DialogX(Me)
        End Get
        Set(ByVal value As Integer)
            WidgetSharedLibrary.DialogX(Me) = value
        End Set
    End Property
    Public Property Y() As Integer Implements WidgetControl.IDialogAttributes.Y
        Get
            Return WidgetSharedLibrary.DialogY(Me)
        End Get
        Set(ByVal value As Integer)
            WidgetSharedLibrary.DialogY(Me) = value
        End Set
    End Property

    Public Property Maximizable() As Boolean Implements WidgetControl.IDialogAttributes.Maximizable
        Get
            Return WidgetSharedLibrary.Maximizable(Me)
        End Get
        Set(ByVal value As Boolean)
            WidgetSharedLibrary.Maximizable(Me) = value
        End Set
    End Property

    Public Property Minimizable() As Boolean Implements WidgetControl.IDialogAttributes.Minimizable
        Get
            Return WidgetSharedLibrary.Minimizable(Me)
        End Get
        Set(ByVal value As Boolean)
            WidgetSharedLibrary.Minimizable(Me) = value
        End Set
    End Property

    Public Property Movable() As Boolean Implements WidgetControl.IDialogAttributes.Movable
        Get
            Return WidgetSharedLibrary.Movable(Me)
        End Get
        Set(ByVal value As Boolean)
            WidgetSharedLibrary.Movable(Me) = value
        End Set
    End Property

    Public Property Resizable() As Boolean Implements WidgetControl.IDialogAttributes.Resizable
        Get
            Return WidgetSharedLibrary.Resizable(Me)
        End Get
        Set(ByVal value As Boolean)
            WidgetSharedLibrary.Resizable(Me) = value
        End Set
    End Property

    Public Property SystemMenu() As String() Implements WidgetControl.IDialogAttributes.SystemMenu
        Get
            Return WidgetSharedLibrary.SystemMenu(Me)
        End Get
        Set(ByVal value As String())
            WidgetSharedLibrary.SystemMenu(Me) = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the first system-menu entry, or String.Empty when the menu is empty. The
    ''' setter replaces the whole menu with one entry: a menu of {"A","B"} set to "C" becomes {"C"}.
    ''' </summary>
    Public Property S_SYS_MENU() As String Implements WidgetControl.IDialogAttributes.S_SYS_MENU
        Get
            If SystemMenu.Length = 0 Then
                Return String.Empty
            Else
                Return SystemMenu(0)
            End If
        End Get
        Set(ByVal value As String)
            Dim sList As List(Of String) = New List(Of String)
            sList.Add(value)
            SystemMenu = sList.ToArray()
        End Set
    End Property
    ''' <summary>
    ''' A_SYS_MENU is an alias that reads and writes the whole SystemMenu array.
    ''' </summary>
    Public Property A_SYS_MENU() As String() Implements WidgetControl.IDialogAttributes.A_SYS_MENU
        Get
            Return SystemMenu
        End Get
        Set(ByVal value As String())
            SystemMenu = value
        End Set
    End Property
    Public ReadOnly Property SystemMenuCount() As Integer Implements WidgetControl.IDialogAttributes.SystemMenuCount
        Get
            Return WidgetSharedLibrary.SystemMenuCount(Me)
        End Get
    End Property

    Public ReadOnly Property SystemMenuEvent() As Integer Implements WidgetControl.IDialogAttributes.SystemMenuEvent
        Get
            Return WidgetSharedLibrary.SystemMenuEvent(Me)
        End Get
    End Property

    Public Property Title() As String Implements WidgetControl.IDialogAttributes.Title
        Get
            Return WidgetSharedLibrary.DialogTitle(Me)
        End Get
        Set(ByVal value As String)
            WidgetSharedLibrary.DialogTitle(Me) = value
        End Set
    End Property

    ''' <summary>
    ''' Four Integer fields in declaration order, laid out sequentially, which gives the left, top,
    ''' right and bottom layout of the Win32 RECT.
    ''' </summary>
    Public Structure RECT
        Dim Left, Top, Right, Bottom As Integer
    End Structure
    ''' <summary>
    ''' The field order has to stay as it is, because GetComboBoxInfo fills this structure in place;
    ''' the caller sets cbSize to the structure's own size before the call.
    ''' </summary>
    Public Structure ComboBoxInfo
        Public cbSize As Integer
        Public rcItem As RECT
        Public rcButton As RECT
        Public stateButton As Integer
        Public hwndCombo As IntPtr
        Public hwndEdit As IntPtr
        Public hwndList As IntPtr
    End Structure

    ''' <summary>
    ''' Fills a ComboBoxInfo for the combo's window handle. A False result leaves the structure
    ''' unfilled, and the DropDown handler then skips its scroll-bar step.
    ''' </summary>
    <SuppressUnmanagedCodeSecurity()> _
    <DllImport("user32.dll", EntryPoint:="GetComboBoxInfo")> _
    Public Shared Function GetComboBoxInfo(ByVal hWnd As IntPtr, ByRef pcbi As ComboBoxInfo) As Boolean
    End Function

    ''' <summary>
    ''' Shows or hides one scroll bar of a window; wBar chooses which bar.
    ''' </summary>
    <SuppressUnmanagedCodeSecurity()> _
    <DllImport("user32.dll", EntryPoint:="ShowScrollBar")> _
    Public Shared Function ShowScrollBar(ByVal hwnd As IntPtr, ByVal wBar As Integer, <MarshalAs(UnmanagedType.Bool)> ByVal bshow As Boolean) As Boolean
    End Function
    ''' <summary>
    ''' The ShowScrollBar selector for the vertical bar.
    ''' </summary>
    Private Const SB_VERT As Integer = 1

    Public Property Closeable() As Boolean
        Get
            Return WidgetSharedLibrary.Closable(Me)
        End Get
        Set(ByVal value As Boolean)
            WidgetSharedLibrary.Closable(Me) = value
        End Set
    End Property
    ' ++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '    COMBO box doesn't support Columns so we make them up
    ' ++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Public Property Columns() As Integer
        Get
            Return WidgetSharedLibrary.DialogColumns(Me)
        End Get
        Set(ByVal value As Integer)
            WidgetSharedLibrary.DialogColumns(Me) = value
        End Set
    End Property

    ''' <summary>
    ''' True picks DropDown or DropDownList from m_editable. It then records the dialog height as
    ''' the base height plus the title bar of a parent Form, so a 21-pixel combo whose parent is not
    ''' a Form records 21. False switches to Simple and records DropDownHeight as the dialog height.
    ''' </summary>
    Public Property DropDownButton() As Boolean
        Get
            Return DropDownStyle <> ComboBoxStyle.Simple
        End Get

        Set(ByVal value As Boolean)
            If value Then
                If m_editable Then
                    DropDownStyle = ComboBoxStyle.DropDown
                Else
                    DropDownStyle = ComboBoxStyle.DropDownList
                End If
                ' The dialog height adds the title bar height of a parent form to the base height.
                Dim titleBar As Integer = 0
                Dim f As System.Windows.Forms.Form = TryCast(Parent, System.Windows.Forms.Form)
                If f IsNot Nothing Then titleBar = WidgetSharedLibrary.GetTitlebarHeight(f)
                WidgetSharedLibrary.DialogHeight(Me) = MyBase.Height + titleBar
            Else
                DropDownStyle = ComboBoxStyle.Simple
                WidgetSharedLibrary.DialogHeight(Me) = DropDownHeight
            End If

        End Set
    End Property

    Private m_editable As Boolean = False
    ''' <summary>
    ''' The style is changed only while the combo is not Simple. On a Simple combo the value is
    ''' stored, and the DropDownButton setter applies it once the button is turned on, so the two
    ''' properties can be set in either order.
    ''' </summary>
    Public Property Editable() As Boolean
        Get
            Return m_editable
        End Get
        Set(ByVal value As Boolean)
            m_editable = value
            If DropDownStyle <> ComboBoxStyle.Simple Then
                If m_editable Then
                    DropDownStyle = ComboBoxStyle.DropDown
                Else
                    DropDownStyle = ComboBoxStyle.DropDownList
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property ItemCount() As Integer
        Get
            Return MyBase.Items.Count
        End Get
    End Property

    ''' <summary>
    ''' The getter copies the items into a new String array in list order. The setter clears the
    ''' list before adding each string, so the new array fully replaces the old contents.
    ''' </summary>
    Public Property Items() As String()
        Get
            Dim l As List(Of String) = New List(Of String)
            For Each item As String In MyBase.Items
                l.Add(item)
            Next
            Return l.ToArray()
        End Get
        Set(ByVal value As String())
            MyBase.Items.Clear()
            For Each s As String In value
                MyBase.Items.Add(s)
            Next
        End Set
    End Property

    ' ++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '   Add ListBackground functionality
    ' ++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Private m_listBackground As Color = BackColor
    <Editor(GetType(PhysicalPenColorUITypeEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    <TypeConverter(GetType(ColorNameTypeConverter))> _
    <CategoryAttribute("Appearance")> _
    Public Property ListBackground() As Color
        Get
            Return m_listBackground
        End Get
        Set(ByVal value As Color)
            m_listBackground = value
        End Set
    End Property

    ' ++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '   Add ListPen functionality
    ' ++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Private m_listPen As Color = ForeColor
    <Editor(GetType(PhysicalPenColorUITypeEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    <CategoryAttribute("Appearance")> _
     <TypeConverter(GetType(ColorNameTypeConverter))> _
    Public Property ListPen() As Color
        Get
            Return m_listPen
        End Get
        Set(ByVal value As Color)
            m_listPen = value
        End Set
    End Property

    ' ++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '   Pen property shadows ForeColor
    ' ++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    <Editor(GetType(PhysicalPenColorUITypeEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    <CategoryAttribute("Appearance")> _
    <TypeConverter(GetType(ColorNameTypeConverter))> _
    Public Shadows Property Pen() As Color
        Get
            Return ForeColor
        End Get
        Set(ByVal value As Color)
            ForeColor = value
        End Set
    End Property


    ''' <summary>
    ''' The getter rounds DropDownHeight / ItemHeight with Math.Round: 106 / 13 ≈ 8.15 gives 8 rows.
    ''' The setter multiplies, so 5 rows at an ItemHeight of 13 gives 65 pixels.
    ''' </summary>
    Public Property Rows() As Integer
        Get
            Return CInt(Math.Round(DropDownHeight / ItemHeight))
        End Get
        Set(ByVal value As Integer)
            DropDownHeight = value * ItemHeight
        End Set
    End Property


    Private m_scrollbar As Boolean = True
    ''' <summary>
    ''' Read in two places: by CreateParams when the window is created and by the DropDown handler
    ''' each time the list opens.
    ''' </summary>
    Public Property Scrollbar() As Boolean
        Get
            Return m_scrollbar
        End Get
        Set(ByVal value As Boolean)
            m_scrollbar = value
        End Set
    End Property

    ''' <summary>
    ''' cbSize must hold the structure size before GetComboBoxInfo runs. hwndList is the drop-down
    ''' list window, and its vertical bar is shown or hidden to match Scrollbar every time the list
    ''' opens.
    ''' </summary>
    Private Sub WCombo_DropDown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.DropDown
        Dim cbInfo As ComboBoxInfo = New ComboBoxInfo()
        cbInfo.cbSize = Marshal.SizeOf(cbInfo)
        Dim result As Boolean = GetComboBoxInfo(Handle, cbInfo)
        If result Then
            If Not Scrollbar Then
                ShowScrollBar(cbInfo.hwndList, SB_VERT, False)
            Else
                ShowScrollBar(cbInfo.hwndList, SB_VERT, True)
            End If
        End If
    End Sub

    ' fixes issue with combobox with dock style set to "fill"
    Private Sub WCombo_DockChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.DockChanged
        ' The Height assigned here is this class's dialog Height, not the base size. The base
        ' height plus the parent's title-bar height is narrowed to Short and then widened back to
        ' Integer.
        If Dock = DockStyle.Fill AndAlso Parent IsNot Nothing Then
            Height = Convert.ToInt16(MyBase.Height + WidgetSharedLibrary.GetTitlebarHeight(CType(Parent, System.Windows.Forms.Form)))
        End If
    End Sub

    ' We override the drawing mechanism to create ListBackground and ListPen behavior
    Private Sub WCombo_DrawItem(ByVal sender As Object, ByVal e As DrawItemEventArgs) Handles Me.DrawItem
        ' The default background and focus rectangle are drawn first, so an index of -1, meaning
        ' there is no item to paint, still leaves a cleared area before the early exit.
        e.DrawBackground()
        e.DrawFocusRectangle()

        If e.Index < 0 Then Exit Sub

        Dim backBrush, penBrush As SolidBrush
        ' A selected item, whatever other flags it has, draws in the system selection colours;
        ' any other item draws with ListBackground and ListPen.
        If (e.State And DrawItemState.Selected) = DrawItemState.Selected Then
            backBrush = New SolidBrush(e.BackColor)
            penBrush = New SolidBrush(e.ForeColor)
        Else
            backBrush = New SolidBrush(ListBackground)
            penBrush = New SolidBrush(ListPen)
        End If

        e.Graphics.FillRectangle(backBrush, e.Bounds)
        ' The fill covers the focus rectangle drawn above, so it is drawn again over the item.
        e.DrawFocusRectangle()

        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        ' The text starts 5 pixels in and is centred vertically with integer division: bounds of
        ' height 15 at top 30 with a font of height 13 give (15 - 13) \ 2 + 30 = 31.
        e.Graphics.DrawString(DirectCast(sender, ComboBox).Items(e.Index).ToString(), DirectCast(sender, ComboBox).Font, penBrush, 5.0F, CSng((e.Bounds.Height - DirectCast(sender, ComboBox).Font.Height) \ 2 + e.Bounds.Top))
        ' Both brushes are created anew on each draw, so both are disposed here.
        backBrush.Dispose()
        penBrush.Dispose()
    End Sub


    Private Sub WCombo_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        ' KeyData includes the modifier keys, so only a plain F1 opens help; Shift+F1 does not
        ' match.
        If e.KeyData = Keys.F1 AndAlso WidgetManagement.ShowContextHelpOnF1() Then
            WidgetSharedLibrary.ShowContextHelp(Me, WidgetName)
        End If
    End Sub

    Private Sub WCombo_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles Me.KeyPress
        If m_PassEvents Then
            ' Every key that raises KeyPress is logged, so a Return press can log KEYSTROKE here
            ' before KeyUp logs RETURN.
            WidgetManagement.BPW_log_event(Me, CShort(KEYSTROKE_EVENT), "KEYSTROKE")
        End If
    End Sub

    Private Sub WCombo_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyUp
        ' KeyCode ignores the modifier keys, so Shift+Return or Ctrl+Return also logs a RETURN
        ' event.
        If e.KeyCode = Keys.Return AndAlso m_PassEvents Then
            WidgetManagement.BPW_log_event(Me, CShort(RETURN_EVENT), "RETURN")
        End If
    End Sub


    Private Sub WCombo_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseClick
        ' Right-click help works only when WidgetManagement allows it, mirroring the F1 check.
        If e.Button = MouseButtons.Right AndAlso WidgetManagement.ShowContextHelpOnRightClick() Then
            WidgetSharedLibrary.ShowContextHelp(Me, WidgetName)
        End If
    End Sub

    ''' <summary>
    ''' At design time a press on the combo's text box does not reach the combo's own handler,
    ''' which takes the mouse (Capture): Mono's designer never hands the combo the release, so the
    ''' mouse would stay with it.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        If Not DesignMode Then
            MyBase.OnMouseDown(e)
        End If
    End Sub

    Private Sub WCombo_SelectedValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.SelectedValueChanged
        ' Changes made through the Selection setter raise this event with the suspend flag set, so
        ' only user-driven changes are logged.
        If Not m_suspendSelectEvent Then
            If m_PassEvents Then
                WidgetManagement.BPW_log_event(Me, CShort(SELECTION_EVENT), "SELECTION")
            End If
        End If

    End Sub

    ''' <summary>
    ''' True only while the Selection setter assigns SelectedIndex.
    ''' </summary>
    Private m_suspendSelectEvent As Boolean = False
    Public Property Selection() As Integer
        Get
            Return SelectedIndex
        End Get
        Set(ByVal value As Integer)
            ' The valid range is -1 through Count - 1, where -1 clears the selection. With 3 items
            ' a value of 3 reports INVALID_SELECTION and leaves the selection unchanged.
            If value >= -1 AndAlso value < MyBase.Items.Count Then
                Try
                    ' Don't allow events to be thrown when Selection property is set 
                    m_suspendSelectEvent = True
                    SelectedIndex = value
                Finally
                    m_suspendSelectEvent = False
                End Try
            Else
                WidgetManagement.Report_Error(Errors.INVALID_SELECTION)
            End If
        End Set
    End Property


    ''' <summary>
    ''' These codes are passed to BPW_log_event together with the matching event names.
    ''' </summary>
    Public Const SELECTION_EVENT As Integer = 0
    Public Const KEYSTROKE_EVENT As Integer = 1
    Public Const RETURN_EVENT As Integer = 2

    Private m_sensitive As Boolean = True
    ''' <summary>
    ''' The stored value is not read back from Enabled, so an Enabled change made elsewhere is not
    ''' reflected here.
    ''' </summary>
    Public Property Sensitive() As Boolean
        Get
            Return m_sensitive
        End Get
        Set(ByVal value As Boolean)
            m_sensitive = value
            Enabled = m_sensitive
        End Set
    End Property

    Public WriteOnly Property ShowList() As Boolean
        Set(ByVal value As Boolean)
            ' A Simple combo always shows its list, so the value is ignored in that style;
            ' otherwise the list is opened or closed.
            If DropDownStyle <> ComboBoxStyle.Simple Then
                DroppedDown = value
            End If
        End Set
    End Property

End Class
