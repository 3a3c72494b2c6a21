' A WinForms Button subclass that paints itself as a custom widget and exposes a fixed set of
' widget attributes to a property grid and to the shared widget layer. Geometry, title, columns,
' rows, the system menu and the window flags are not stored here; they are read and written
' through WidgetSharedLibrary and WidgetManagement, with this control passed as the key. The
' button keeps one label per state, each click advances State cyclically, and the caption follows
' the current label. OnPaint draws the parent behind the button, then the background and border
' for m_bstate, then the centred text; the mouse, focus and Sensitive handlers move m_bstate
' between Normal, Pushed, Checked and Inactive. The ICustomTypeDescriptor members reduce the
' reported properties to the names in VisibleProperties.
#Region "Imports"

Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing
Imports System.Drawing.Design
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Imports WidgetControl

#End Region ' Imports

''' <summary>
''' The Designer attribute hosts the control with WidgetControl.CustomControlDesigner at design
''' time, and ToolboxBitmap reuses the stock Button icon.
''' </summary>
<ToolboxBitmap(GetType(Button))> _
<Designer(GetType(WidgetControl.CustomControlDesigner))> _
Public Class WPushButton
    Inherits System.Windows.Forms.Button
    Implements ICustomTypeDescriptor, WidgetControl.IWidget, WidgetControl.IGenericAttributes, WidgetControl.IDialogAttributes

#Region "Private Fields"
    ''' <summary>
    ''' Text layout shared by every OnPaint call. It is created once in the constructor and disposed
    ''' in the Disposed handler, which is why OnPaint checks it for Nothing.
    ''' </summary>
    Private m_stringFormat As StringFormat
#End Region ' Private Fields

#Region "Events"
#End Region ' Events

#Region "Constructors"
    Public Sub New()
        MyBase.New()

        ' Set default options for control
        BackColor = Color.Transparent
        ForeColor = SystemColors.ControlText
        ' UserPaint hands all drawing to OnPaint. AllPaintingInWmPaint together with
        ' OptimizedDoubleBuffer avoids flicker by skipping a separate background erase.
        ' SupportsTransparentBackColor is the style that permits the Transparent BackColor.
        SetStyle(ControlStyles.UserPaint Or _
        ControlStyles.AllPaintingInWmPaint Or _
        ControlStyles.OptimizedDoubleBuffer Or _
        ControlStyles.SupportsTransparentBackColor, True)
        DoubleBuffered = True

        ' Create string formatter object
        m_stringFormat = New StringFormat(StringFormatFlags.NoWrap)
        ' NoWrap, centring on both axes and no trimming keep the caption on one line in the middle
        ' of the display rectangle. Text that is too wide is clipped by that rectangle rather than
        ' shortened with an ellipsis.
        m_stringFormat.Alignment = StringAlignment.Center
        m_stringFormat.LineAlignment = StringAlignment.Center
        m_stringFormat.Trimming = StringTrimming.None

        ' The caption starts as "PushButton", and the first read of Labels copies it into label 0.
        ' AutoSize is off so the size stays under widget control instead of following the caption
        ' length.
        MyBase.Text = WidgetName
        MyBase.AutoSize = False
    End Sub ' New
#End Region ' Constructors

#Region "Methods"
    ''' <summary>
    ''' Gives a newly created widget its defaults: the title "PushButton", 13 columns for a level-0
    ''' widget and 10 otherwise, one dialog row, and a tab stop so keyboard focus can reach the
    ''' button.
    ''' </summary>
    Public Sub Initialize() Implements WidgetControl.IWidget.Initialize
        Title = "PushButton"
        If WidgetSharedLibrary.IsLevel0Widget(Me) Then
            Columns = 13
        Else
            Columns = 10
        End If
        WidgetSharedLibrary.DialogRows(Me) = 1
        Me.TabStop = True
    End Sub ' Initialize
#End Region ' Methods

#Region "Widget Code"
    ''' <summary>
    ''' Numeric identifiers assigned from outside through ID and SysID; this class only stores them.
    ''' </summary>
    Private m_ID As Short = 0
    Private m_SysID As Short = 0
    ''' <summary>
    ''' Font handle kept between FONTS calls. The getter asks WidgetManagement for the spec of this
    ''' handle, and the setter passes it along with the new spec when the Font is built.
    ''' </summary>
    Private m_hFont As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Whitelist used by FilterProperties and returned by PropertyNames. A public property that is
    ''' not named here is hidden from the property grid.
    ''' </summary>
    Private VisibleProperties() As String = { _
    "Background", "Border", "FontSize", _
    "Columns", "Closeable", "Height", "HelpFile", _
    "HelpTopic", "InsideHeight", "InsideWidth", _
    "Label", "Labels", "Maximizable", "Minimizable", _
    "Movable", "PanelDefault", "Pen", "Resizable", _
    "Sensitive", "StackingOrder", "State", "States", _
    "SystemMenu", "SystemMenuCount", "SystemMenuEvent", _
    "TabStop", "Title", "UserData", "Version", _
    "Visible", "Width", "X", "Y", "Location", "Size", "Parent", "Name"}

    ''' <summary>
    ''' The nearest Form ancestor, or Nothing while the button is not on a form. Focus,
    ''' InsideHeight, InsideWidth and PanelDefault all depend on it.
    ''' </summary>
    Private ReadOnly Property ImmediateParentForm() As Form
        Get
            Return Me.FindForm()
        End Get
    End Property

    Public Property ID() As Short Implements WidgetControl.IWidget.ID
        Get
            Return m_ID
        End Get
        Set(ByVal value As Short)
            m_ID = value
        End Set
    End Property

    Public Property SysID() As Short Implements WidgetControl.IWidget.SysID
        Get
            Return m_SysID
        End Get
        Set(ByVal value As Short)
            m_SysID = value
        End Set
    End Property

    ''' <summary>
    ''' Generic access by attribute name. Lookup and storage happen entirely in WidgetSharedLibrary,
    ''' which receives this control as the key.
    ''' </summary>
    Public Property Attribute(ByVal name As String) As Object Implements WidgetControl.IGenericAttributes.Attribute
        Get
            Return WidgetSharedLibrary.Attribute(Me, name)
        End Get
        Set(ByVal value As Object)
            WidgetSharedLibrary.Attribute(Me, name) = value
        End Set
    End Property

    Public ReadOnly Property AttributeType(ByVal name As String) As Type Implements WidgetControl.IGenericAttributes.AttributeType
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
    ''' Declared Shared so callers can query it from the type without an instance.
    ''' </summary>
    Public Shared ReadOnly Property CreatesWindow() As Boolean
        Get
            Return True
        End Get
    End Property

#Region "Design Time Only Code"

    ''' <summary>
    ''' Always returns the not-implemented error code; nothing is attached to the parent.
    ''' </summary>
    Public Function AddToParent(ByVal parent As Object) As WidgetControl.Errors Implements WidgetControl.IWidget.AddToParent
        Return WidgetControl.Errors.ERR_BPLUS_NOTIMPLEMENTED
    End Function ' AddToParent


    ''' <summary>
    ''' Shared constant used as the initial caption and passed to ShowContextHelp by the F1 and
    ''' right-click handlers.
    ''' </summary>
    Public Shared ReadOnly Property WidgetName() As String
        Get
            Return "PushButton"
        End Get
    End Property

    Public Shared Function DoThis() As Integer
        Return 1
    End Function ' DoThis
#End Region ' Design Time Only Code

    ''' <summary>
    ''' Returns the field array itself rather than a copy, so a caller that writes into it changes
    ''' what FilterProperties lets through.
    ''' </summary>
    Public ReadOnly Property PropertyNames() As String() Implements WidgetControl.IWidget.PropertyNames
        Get
            Return VisibleProperties
        End Get
    End Property

#Region "ICustomTypeDescriptor Implementation"

    ''' <summary>
    ''' Round trip of the font spec string through WidgetManagement. Setting it replaces Font with
    ''' the object WidgetManagement builds from the spec.
    ''' </summary>
    Public Property FONTS() As String
        Get
            Return WidgetManagement.WidgetGetFontSpec(m_hFont)
        End Get
        Set(ByVal value As String)
            Me.Font = WidgetManagement.WidgetCreateFont(value, m_hFont)
        End Set
    End Property

    ''' <summary>
    ''' Alias of FONTS under the name listed in VisibleProperties, so the grid shows the font spec
    ''' as FontSize.
    ''' </summary>
    Public Property FontSize() As String
        Get
            Return FONTS
        End Get
        Set(ByVal value As String)
            FONTS = value
        End Set
    End Property

    Public Overloads Overrides Property Font() As Font
        Get
            Return MyBase.Font
        End Get
        Set(ByVal value As Font)
            MyBase.Font = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the reduced descriptor set the grid sees. A descriptor survives only if its name is
    ''' in VisibleProperties, it is browsable, and an equal descriptor has not already been added.
    ''' For example, of Text, Title and Label only Title and Label pass, because Text is not in the
    ''' list.
    ''' </summary>
    Private Function FilterProperties(ByVal pdc As PropertyDescriptorCollection) As PropertyDescriptorCollection
        Dim visiblePropertiesList As New List(Of String)

        For Each s As String In VisibleProperties
            visiblePropertiesList.Add(s)
        Next

        ' Starts with no entries, since -1 is the upper bound of the array, and grows through Add.
        Dim pdcOut As New PropertyDescriptorCollection(New PropertyDescriptor(-1) {})
        For Each pd As PropertyDescriptor In pdc
            If visiblePropertiesList.Contains(pd.Name) AndAlso pd.IsBrowsable AndAlso Not pdcOut.Contains(pd) Then
                pdcOut.Add(pd)
            End If
        Next
        Return pdcOut
    End Function

    ''' <summary>
    ''' Passing True makes TypeDescriptor skip this class's own ICustomTypeDescriptor and return the
    ''' default metadata. Without it, each of these calls would come back into this class and
    ''' recurse without end.
    ''' </summary>
    Public Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
        ' return attributes...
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

    Public Function GetEvents(ByVal attributes() As Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, attributes, True)
    End Function

    Public Function GetEvents() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)
    End Function

    Public Function GetProperties(ByVal attributes() As Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        ' Filtering runs after the default lookup, so both the caller's attribute filter and the
        ' name whitelist apply.
        Return FilterProperties(TypeDescriptor.GetProperties(Me, attributes, True))
    End Function

    Public Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        ' return properties ...
        Return FilterProperties(TypeDescriptor.GetProperties(Me, True))
    End Function

    ''' <summary>
    ''' Every descriptor, including those of inherited properties, is answered with this instance as
    ''' its owner.
    ''' </summary>
    Public Function GetPropertyOwner(ByVal pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
        ' return owner ...
        Return Me
    End Function
#End Region ' ICustomTypeDescriptor Implementation


    ''' <summary>
    ''' Fill colour passed to RenderButton. It is separate from BackColor, which stays Transparent
    ''' so the parent shows around the drawn shape.
    ''' </summary>
    Private m_background As Color = SystemColors.Control
    Public Property Background() As Color Implements WidgetControl.IDialogAttributes.Background
        Get
            Return m_background
        End Get
        Set(ByVal value As Color)
            m_background = value
            ' Invalidate makes OnPaint redraw with the new value; Border does the same below.
            Invalidate()
        End Set
    End Property
    Private m_border As Boolean = True
    Public Property Border() As Boolean Implements WidgetControl.IDialogAttributes.Border
        Get
            Return m_border
        End Get
        Set(ByVal value As Boolean)
            m_border = value
            Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' The getter reports real keyboard focus. The setter first sets ApplicationFocus on a
    ''' ContainedForm parent to the opposite of value. False then shows the parent form and focuses
    ''' this button; True hides the parent form and calls BPW_FocusHTBasicWindow.
    ''' </summary>
    Public Property Focus() As Boolean Implements WidgetControl.IGenericAttributes.Focus
        Get
            Return MyBase.Focused
        End Get
        Set(ByVal value As Boolean)
            Dim cf As ContainedForm = TryCast(ImmediateParentForm, ContainedForm)
            If cf IsNot Nothing Then
                cf.ApplicationFocus = Not value
            End If

            If Not value Then
                ImmediateParentForm.Show()
                ' MyBase is required here, because within this class the name Focus refers to this
                ' Boolean property, which hides the inherited Focus method.
                MyBase.Focus()
            Else
                ImmediateParentForm.Hide()
                WidgetManagement.BPW_FocusHTBasicWindow()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Height, Width, X and Y are kept by WidgetSharedLibrary with this control as the key, and
    ''' this class keeps no copy. These declarations hide the inherited Control members of the same
    ''' names for code that uses WPushButton.
    ''' </summary>
    Public Property Height() As Integer Implements WidgetControl.IDialogAttributes.Height
        Get
            Return WidgetSharedLibrary.DialogHeight(Me)
        End Get
        Set(ByVal value As Integer)
            WidgetSharedLibrary.DialogHeight(Me) = value
        End Set
    End Property

    Private m_helpFile As String = ""
    Public Property HelpFile() As String Implements WidgetControl.IGenericAttributes.HelpFile
        Get
            Return m_helpFile
        End Get
        Set(ByVal value As String)
            m_helpFile = value
        End Set
    End Property


    Private m_helpTopic As String = ""
    Public Property HelpTopic() As String Implements WidgetControl.IGenericAttributes.HelpTopic
        Get
            Return m_helpTopic
        End Get
        Set(ByVal value As String)
            m_helpTopic = value
        End Set
    End Property

    ''' <summary>
    ''' For a level-0 widget the inside size is the parent form's client area; otherwise it is the
    ''' button's own. For example, a level-0 button 80 pixels high on a form with a client height of
    ''' 300 reports 300. InsideWidth below follows the same rule.
    ''' </summary>
    Public ReadOnly Property InsideHeight() As Integer Implements WidgetControl.IGenericAttributes.InsideHeight
        Get
            Dim ih As Integer = ClientSize.Height
            If WidgetSharedLibrary.IsLevel0Widget(Me) Then
                ih = ImmediateParentForm.ClientSize.Height
            End If
            Return ih
        End Get
    End Property

    Public ReadOnly Property InsideWidth() As Integer Implements WidgetControl.IGenericAttributes.InsideWidth
        Get
            Dim iw As Integer = ClientSize.Width
            If WidgetSharedLibrary.IsLevel0Widget(Me) Then
                iw = ImmediateParentForm.ClientSize.Width
            End If
            Return iw
        End Get
    End Property

    ''' <summary>
    ''' Always reads False. The setter accepts the value and drops it.
    ''' </summary>
    Public Property RestoreScreen() As Boolean Implements WidgetControl.IGenericAttributes.RestoreScreen
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' The position among the parent's Controls, where index 0 is frontmost in the z-order. With no
    ''' parent the getter falls through, and VB returns the default of 0. The setter moves the
    ''' control with SetChildIndex.
    ''' </summary>
    Public Property StackingOrder() As Integer Implements WidgetControl.IGenericAttributes.StackingOrder
        Get
            If Parent IsNot Nothing AndAlso Parent.Controls IsNot Nothing Then
                Return Parent.Controls.IndexOf(Me)
            End If
        End Get
        Set(ByVal value As Integer)
            If Parent IsNot Nothing Then
                Parent.Controls.SetChildIndex(Me, value)
            End If
        End Set
    End Property

    Private m_userData As String = ""
    Public Property UserData() As String Implements WidgetControl.IGenericAttributes.UserData
        Get
            Return m_userData
        End Get
        Set(ByVal value As String)
            m_userData = value
        End Set
    End Property

    ''' <summary>
    ''' Constant reported by the read-only Version property.
    ''' </summary>
    Private Const m_Version As String = "10.0"
    Public ReadOnly Property Version() As String Implements WidgetControl.IGenericAttributes.Version
        Get
            Return m_Version
        End Get
    End Property

    Private m_Visible As Boolean = True
    ''' <summary>
    ''' In design mode the value lives only in m_Visible, so clearing it in the grid does not hide
    ''' the control on the design surface. At run time the setter goes through WidgetSharedLibrary,
    ''' and the getter reports the base control's actual visibility.
    ''' </summary>
    Public Shadows Property Visible() As Boolean Implements WidgetControl.IGenericAttributes.Visible
        Get
            If DesignMode Then
                Return m_Visible
            Else
                Return MyBase.Visible
            End If
        End Get
        Set(ByVal value As Boolean)
            m_Visible = value
            If Not DesignMode Then
                WidgetSharedLibrary.Visible(Me) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Overloads the inherited Size by name and routes through the Width and Height above. Setting
    ''' (80,24) therefore performs two separate dialog updates, width first.
    ''' </summary>
    Public Overloads Property Size() As Size
        Get
            Return New Size(Width, Height)
        End Get
        Set(ByVal value As Size)
            Width = value.Width
            Height = value.Height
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

    ''' <summary>
    ''' The system menu entries live in WidgetSharedLibrary; S_SYS_MENU and A_SYS_MENU are
    ''' single-string and array views of the same list.
    ''' </summary>
    Public Property SystemMenu() As String() Implements WidgetControl.IDialogAttributes.SystemMenu
        Get
            Return WidgetSharedLibrary.SystemMenu(Me)
        End Get
        Set(ByVal value As String())
            WidgetSharedLibrary.SystemMenu(Me) = value
        End Set
    End Property

    Public Property S_SYS_MENU() As String Implements WidgetControl.IDialogAttributes.S_SYS_MENU
        Get
            ' An empty menu gives an empty string instead of an index error.
            If Me.SystemMenu.Length = 0 Then
                Return String.Empty
            End If
            Return Me.SystemMenu(0)
        End Get
        Set(ByVal value As String)
            ' Setting one string replaces the whole menu with a one-entry array. For example, a
            ' menu of {"A","B"} becomes {"C"} after S_SYS_MENU = "C".
            Dim sys_menu As New List(Of String)()
            sys_menu.Add(value)
            Me.SystemMenu = sys_menu.ToArray()
        End Set
    End Property

    Public Property A_SYS_MENU() As String() Implements WidgetControl.IDialogAttributes.A_SYS_MENU
        Get
            Return Me.SystemMenu
        End Get
        Set(ByVal value As String())
            Me.SystemMenu = value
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

    ' Get / set the current number of columns
    Public Property Columns() As Integer
        Get
            Return WidgetSharedLibrary.DialogColumns(Me)
        End Get
        Set(ByVal value As Integer)
            WidgetSharedLibrary.DialogColumns(Me) = value
        End Set
    End Property


    '========================================================
    ' PROPERTY Get's/Set's the closable state value for 
    '    this container (wf_type_closable).
    Public Property Closeable() As Boolean
        Get
            Return WidgetSharedLibrary.Closable(Me)
        End Get
        Set(ByVal value As Boolean)
            WidgetSharedLibrary.Closable(Me) = value
        End Set
    End Property


    '========================================================
    'PROPERTY Get's/Set's the caption for this control.
    Public Property Label() As String
        Get
            ' The caption is the current state's label. The getter reads Text. The setter writes
            ' into the current State's slot through Labels, which creates the array first if
            ' needed, and then shows that slot.
            Return Me.Text
        End Get
        Set(ByVal Value As String)
            ' changes the current state's label
            Labels(m_State) = Value
            Me.Text = m_Labels(m_State)
        End Set
    End Property

    '========================================================
    Private m_Labels() As String
    ''' <summary>
    ''' Upper bound for both States and the accepted length of a Labels array.
    ''' </summary>
    Private Const c_MaxStates As Integer = 256
    ''' <summary>
    ''' The getter lazily builds a one-entry array from the caption, so a button whose Labels were
    ''' never set still has label 0 equal to its Text.
    ''' </summary>
    <TypeConverter(GetType(StringArrayTypeConverter))> _
    Public Property Labels() As String()
        Get
            If m_Labels Is Nothing Then
                m_Labels = New String(0) {}
                m_Labels(0) = Me.Label
            End If
            Return m_Labels
        End Get
        Set(ByVal value As String())
            ' An array longer than 256 entries reports Index_Range_Error and changes nothing. An
            ' array longer than the current one is taken as is (the same array object, not a
            ' copy). Otherwise entries are copied in place, only for indices below States. For
            ' example, current {"A","B","C"} with States 2, given {"X","Y","Z"}, becomes
            ' {"X","Y","C"}.
            If value.Length > c_MaxStates Then
                WidgetManagement.Report_Error(Errors.Index_Range_Error)
            Else
                If m_Labels Is Nothing Then
                    m_Labels = value
                Else
                    If value.Length > m_Labels.Length Then
                        m_Labels = value
                    Else
                        For i As Integer = 0 To value.Length - 1
                            If i < States Then m_Labels(i) = value(i)
                        Next i
                    End If
                End If

                ' Re-shows a label through the Label setter. A State of 0, or one beyond the
                ' array, shows label 0.
                If m_Labels.Length > Me.State AndAlso Me.State > 0 Then
                    Label = m_Labels(Me.State)
                Else
                    Label = m_Labels(0)
                End If
            End If
        End Set
    End Property

    '========================================================
    'PROPERTY - sets the button as default on parent form.
    Public Property PanelDefault() As Boolean
        Get
            ' A level-0 widget reports Panels_Not_Layered_Screen and reads as False. Otherwise the
            ' value is True when the parent form's AcceptButton is this button, so pressing Enter
            ' on the form clicks it.
            Dim returnValue As Boolean = False
            If WidgetSharedLibrary.IsLevel0Widget(Me) Then
                WidgetManagement.Report_Error(Errors.Panels_Not_Layered_Screen)
            Else
                ' Get the default form and see if this button is it...
                Dim frm As Form = Me.ImmediateParentForm
                If frm IsNot Nothing AndAlso frm.AcceptButton Is Me Then
                    returnValue = True
                End If
            End If
            Return returnValue
        End Get
        Set(ByVal Value As Boolean)
            ' The setter uses the same level-0 guard. Otherwise True makes this button the form's
            ' AcceptButton, and False sets AcceptButton to Nothing.
            If WidgetSharedLibrary.IsLevel0Widget(Me) Then
                WidgetManagement.Report_Error(Errors.Panels_Not_Layered_Screen)
            Else
                ' Get the default form
                Dim frm As Form = Me.ImmediateParentForm
                Dim pan As Panel = DirectCast(Parent, Panel)

                If frm IsNot Nothing Then
                    If Value Then
                        ' This is not the default button for top level container, make it default.
                        frm.AcceptButton = Me
                    Else
                        ' This IS the default button for top level container clear default.
                        frm.AcceptButton = Nothing
                    End If
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' The text colour. It maps onto ForeColor and is the brush colour in OnPaint, while the
    ''' disabled look uses a much lighter tint of it. The converter and editor attributes control
    ''' how the grid shows and edits the colour.
    ''' </summary>
    <TypeConverter(GetType(ColorNameTypeConverter)), Editor(GetType(PhysicalPenColorUITypeEditor), GetType(UITypeEditor))> _
<Category("Appearance")> _
    Public Shadows Property Pen() As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal value As Color)
            MyBase.ForeColor = value
            Invalidate()
        End Set
    End Property


    Private m_sensitive As Boolean = True
    ''' <summary>
    ''' Enables or disables the control and sets the paint state: Inactive when False, which OnPaint
    ''' draws with light text, and Normal when True.
    ''' </summary>
    Public Property Sensitive() As Boolean
        Get
            Return m_sensitive
        End Get
        Set(ByVal value As Boolean)
            m_sensitive = value
            Me.Enabled = m_sensitive
            If value = False Then
                m_bstate = ButtonState.Inactive
            Else
                m_bstate = ButtonState.Normal
            End If
            Invalidate()
        End Set
    End Property
    Private m_State As Integer = 0
    ''' <summary>
    ''' Zero-based index into Labels. DefaultValue(0) lets the designer treat 0 as unchanged.
    ''' </summary>
    <DefaultValue(0)> _
    Public Property State() As Integer
        Get
            Return m_State
        End Get
        Set(ByVal value As Integer)
            ' Values outside 0 to States-1 report Index_Range_Error and leave both State and the
            ' caption unchanged. For example, with States 3, State = 3 is refused and State = 2
            ' shows Labels(2).
            If (value < 0) Or (value >= States) Then
                WidgetManagement.Report_Error(Errors.Index_Range_Error)
                Return
            End If

            m_State = value
            Me.Text = Labels(m_State)
        End Set
    End Property
    Private m_States As Integer = 1
    ''' <summary>
    ''' The number of states, from 1 to 256. Changing it resizes Labels: new slots get "Label n"
    ''' with n counting from 1, and surplus slots are dropped. For example, {"On","Off"} with States
    ''' = 4 becomes {"On","Off","Label 3","Label 4"}. Setting States = 1 then gives {"On"} and, if
    ''' State was 1 or more, moves State to 0 and shows "On".
    ''' </summary>
    <DefaultValue(1)> _
    Public Property States() As Integer
        Get
            Return m_States
        End Get
        Set(ByVal value As Integer)
            If (value < 1) Or (value > c_MaxStates) Then
                WidgetManagement.Report_Error(Errors.Index_Range_Error)
            Else
                m_States = value
                Dim newLabels(value - 1) As String
                ' With no labels yet, the new array is filled entirely with defaults; States = 2
                ' gives {"Label 1","Label 2"}.
                If m_Labels Is Nothing Then
                    m_Labels = newLabels
                    For i As Integer = 0 To value - 1
                        m_Labels(i) = "Label " + (i + 1).ToString()
                    Next i
                Else
                    If m_Labels.Length < value Then
                        For i As Integer = 0 To value - 1
                            If i < m_Labels.Length Then
                                newLabels(i) = m_Labels(i)
                            Else
                                newLabels(i) = "Label " + (i + 1).ToString()
                            End If
                        Next i
                    ElseIf m_Labels.Length > value Then
                        For i As Integer = 0 To newLabels.Length - 1
                            newLabels(i) = m_Labels(i)
                        Next i
                    Else
                        ' The labels array already has the requested length, so it is kept as it
                        ' is.
                        Return
                    End If
                    m_Labels = newLabels
                    ' A State past the new last state moves to that last state.
                    If m_State >= value Then State = value - 1
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each click advances State and wraps after the last state, so with States 3 the sequence is
    ''' 0, 1, 2, 0. The State setter updates the caption, and then the click is logged as
    ''' "ACTIVATED". Button raises Click for keyboard activation as well, so those key presses also
    ''' advance the state.
    ''' </summary>
    Private Sub WPushButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Click
        If Me.State < Me.States - 1 Then
            Me.State = Me.State + 1
        Else
            Me.State = 0
        End If
        WidgetManagement.BPW_log_event(Me, 0, "ACTIVATED")
    End Sub 'WPushButton_Click

    Private Sub WPushButton_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Disposed
        If m_stringFormat IsNot Nothing Then
            m_stringFormat.Dispose()
        End If
    End Sub ' WPushButton_Disposed

    ''' <summary>
    ''' KeyData includes the modifier keys, so only a bare F1 matches; Shift+F1 does not.
    ''' </summary>
    Private Sub WPushButton_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        ' Show context sensitive help if enabled and this is the focused control
        If e.KeyData = Keys.F1 AndAlso WidgetManagement.ShowContextHelpOnF1() Then
            WidgetSharedLibrary.ShowContextHelp(Me, Me.WidgetName)
        End If
    End Sub ' WPushButton_KeyDown


    ''' <summary>
    ''' Leaving focus drops the Checked look set by Enter back to Normal.
    ''' </summary>
    Private Sub WPushButton_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles Me.LostFocus
        If Enabled Then
            m_bstate = ButtonState.Normal
        End If
    End Sub ' WPushButton_LostFocus


    Private Sub WPushButton_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseClick
        ' Show context sensitive help if enabled and this control was right clicked
        If e.Button = MouseButtons.Right AndAlso WidgetManagement.ShowContextHelpOnRightClick() Then
            WidgetSharedLibrary.ShowContextHelp(Me, Me.WidgetName)
        End If
    End Sub ' WPushButton_MouseClick


    ''' <summary>
    ''' The drawing order matters: the parent's background and content come first, then the button
    ''' shape, then the text, each painted over the last.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal pevent As PaintEventArgs)
        ' Give the button a transparent background effect
        If Parent IsNot Nothing Then
            ' The graphics container isolates the translation, so after EndContainer the button's
            ' own drawing uses its normal coordinates.
            Dim savedState As GraphicsContainer = pevent.Graphics.BeginContainer()
            ' Shifts the origin so the parent's coordinates line up with this control, and moves
            ' the clip rectangle into parent coordinates. For example, a button at Left 20, Top 10
            ' with clip (0,0,80,24) asks the parent to paint its region (20,10,80,24), which lands
            ' at the button's (0,0).
            pevent.Graphics.TranslateTransform(-Me.Left, -Me.Top)
            Dim rc As Rectangle = pevent.ClipRectangle
            rc.Offset(Me.Left, Me.Top)
            Dim ev As New PaintEventArgs(pevent.Graphics, rc)
            Me.InvokePaintBackground(Me.Parent, ev)
            Me.InvokePaint(Me.Parent, ev)
            pevent.Graphics.EndContainer(savedState)
        Else
            ' With no parent there is nothing to show through, so the ordinary background is
            ' painted.
            MyBase.OnPaintBackground(pevent)
        End If

        ' SourceOver blends the button drawing over the parent image instead of replacing its
        ' pixels. The rectangle handed to RenderButton is one pixel narrower and shorter than the
        ' display area, so an outline drawn on its edges stays inside the control.
        pevent.Graphics.CompositingMode = CompositingMode.SourceOver
        ' Draw the button background and border
        CustomDrawing.RenderButton(pevent.Graphics, _
            New Rectangle(Me.DisplayRectangle.X, _
                          Me.DisplayRectangle.Y, _
                          Me.DisplayRectangle.Width - 1, _
                          Me.DisplayRectangle.Height - 1), _
            Background, _
            m_bstate, _
            Border)

        ' Draw the text aligned using the string formatter
        If Not String.IsNullOrEmpty(MyBase.Text) AndAlso m_stringFormat IsNot Nothing Then
            ' The Inactive state, set by Sensitive False, draws the text in
            ' ControlPaint.LightLight of Pen; every other state uses Pen itself. Each brush is
            ' disposed by its Using block after the one paint.
            If m_bstate = ButtonState.Inactive Then
                Using disabledBrush As New SolidBrush(ControlPaint.LightLight(Pen))
                    pevent.Graphics.DrawString(MyBase.Text, _
                        Font, _
                        disabledBrush, _
                        Me.DisplayRectangle, _
                        m_stringFormat)
                End Using
            Else
                Using penBrush As New SolidBrush(Pen)
                    pevent.Graphics.DrawString(MyBase.Text, _
                        Font, _
                        penBrush, _
                        Me.DisplayRectangle, _
                        m_stringFormat)
                End Using
            End If
        End If
    End Sub ' OnPaint

    ''' <summary>
    ''' Paint state shared by the handlers and OnPaint. MouseDown sets Pushed. MouseUp sets Checked
    ''' when released over the button and Normal when released outside. Enter sets Checked,
    ''' LostFocus sets Normal, and Sensitive sets Inactive or Normal.
    ''' </summary>
    Private m_bstate As ButtonState = ButtonState.Normal
    Private Sub WPushButton_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseDown
        ' If the state is already Pushed, no repaint is needed.
        If Enabled AndAlso m_bstate <> ButtonState.Pushed Then
            m_bstate = ButtonState.Pushed
            Invalidate()
        End If
    End Sub ' WPushButton_MouseDown


    Private Sub WPushButton_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseUp
        If Enabled Then
            ' Mouse could have been clicked but then dragged off the button, simulate
            ' how windows handles this - button is up, but no click event is generated.
            If Me.ClientRectangle.Contains(e.Location) Then
                ' Checked is the focused, released look, the same state that Enter sets.
                m_bstate = ButtonState.Checked
            Else
                m_bstate = ButtonState.Normal
            End If
            ' Show context sensitive help if enabled and this control was right clicked
            If e.Button = MouseButtons.Right AndAlso WidgetManagement.ShowContextHelpOnRightClick() Then
                WidgetSharedLibrary.ShowContextHelp(Me, Me.WidgetName)
            End If
            Invalidate()
        End If
    End Sub ' WPushButton_MouseUp

    Private Sub WPushButton_Enter(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Enter
        ' Entering focus while the mouse holds the button down keeps the Pushed look.
        If Enabled AndAlso m_bstate <> ButtonState.Pushed Then
            m_bstate = ButtonState.Checked
            Invalidate()
        End If
    End Sub ' WPushButton_Enter

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
    End Sub ' OnResize


    ''' <summary>
    ''' Browsable(False) hides this from the grid. When the control is sited, the getter first
    ''' copies the site's name into the base Name, so a rename on the design surface is picked up
    ''' here. The setter writes the new name to both the base Name and the site.
    ''' </summary>
    <Browsable(False)> _
    Public Shadows Property Name() As String
        Get
            If Me.Site IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.Site.Name) Then
                MyBase.Name = Me.Site.Name
            End If
            Return MyBase.Name
        End Get
        Set(ByVal value As String)
            MyBase.Name = value
            If Me.Site IsNot Nothing Then
                Me.Site.Name = value
            End If
        End Set
    End Property
#End Region ' Widget Code
End Class ' WPushButton
