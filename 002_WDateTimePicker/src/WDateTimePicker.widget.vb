' Wraps a Windows Forms DateTimePicker as a widget. Its date, time, range and display options are
' exposed as plain string, integer and boolean attributes. Dialog-level attributes (title,
' geometry, system menu, window buttons, visibility, generic attribute lookup) are forwarded to
' WidgetSharedLibrary and WidgetManagement, with this control passed as the subject. The
' ICustomTypeDescriptor implementation sends every property request through FilterProperties, so
' designers and property grids see only the browsable names listed in VisibleProperties. Each date
' component setter rebuilds Value from the current Value with one part replaced, so results depend
' on the current Value, on calendar rules and on MinDate/MaxDate. Mouse clicks, F1 and the Focus
' setter tie the control to its hosting form and the HT Basic window.
Imports System.Drawing
Imports System.Windows.Forms
Imports WidgetControl
Imports System.ComponentModel

''' <summary>
''' Wrapper class for System.Windows.Forms.DateTimePicker
''' </summary>
<ToolboxBitmap(GetType(DateTimePicker))> _
<Designer(GetType(CustomControlDesigner))> _
Public Class WDateTimePicker
    Inherits DateTimePicker
    Implements ICustomTypeDescriptor, IWidget, IGenericAttributes, IDialogAttributes


#Region "IWidget, IGenericAttributes implementations///////////////////////////////////////////////////////////////////////"
    ''' <summary>
    ''' Backing store for ID, starting at 0; this class only stores and returns it and gives it no
    ''' meaning of its own.
    ''' </summary>
    Private m_ID As Short = 0
    Private m_SysID As Short = 0
    ''' <summary>
    ''' Sets the ID of the Widget
    ''' </summary>
    Public Property ID() As Short Implements IWidget.ID
        Get
            Return m_ID
        End Get
        Set(ByVal value As Short)
            m_ID = value
        End Set
    End Property
    ''' <summary>
    ''' Gets the System Object ID of the Widget
    ''' </summary>
    Public Property SysID() As Short Implements IWidget.SysID
        Get
            Return m_SysID
        End Get
        Set(ByVal value As Short)
            m_SysID = value
        End Set
    End Property
    ''' <summary>
    ''' Get or set an attribute of the Widget
    ''' </summary>
    Public Property Attribute(ByVal name As String) As Object Implements IGenericAttributes.Attribute
        Get
            ' Lookup and assignment are done entirely by WidgetSharedLibrary, which receives this
            ' instance plus the name; how unknown names are handled is up to that library.
            Return WidgetSharedLibrary.Attribute(Me, name)
        End Get
        Set(ByVal value As Object)
            WidgetSharedLibrary.Attribute(Me, name) = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the type of the requested attribute
    ''' </summary>
    Public ReadOnly Property AttributeType(ByVal name As String) As Type Implements IGenericAttributes.AttributeType
        Get
            Return WidgetSharedLibrary.AttributeType(Me, name)
        End Get
    End Property
    ''' <summary>
    ''' Returns true if attribute exists else false
    ''' </summary>
    Public ReadOnly Property HasAttribute(ByVal name As String) As Boolean Implements IGenericAttributes.HasAttribute
        Get
            Return WidgetSharedLibrary.HasAttribute(Me, name)
        End Get
    End Property
    ''' <summary>
    ''' Returns a list of all of the attributes
    ''' </summary>
    Public ReadOnly Property PropertyNames() As String() Implements IGenericAttributes.PropertyNames
        Get
            ' Returns the same array instance that FilterProperties reads, so writing into the
            ' returned array changes which properties the property grid shows.
            Return VisibleProperties
        End Get
    End Property
    ''' <summary>
    ''' Initializes the default attributes of the Widget.
    ''' </summary>
    Public Sub Initialize() Implements IWidget.Initialize
        ' Defaults: no auto-sizing, the widget name as title, and a 20-column by 1-row size;
        ' Title, Columns and Rows are all stored through WidgetSharedLibrary.
        Me.AutoSize = False
        Title = "DateTimePicker"
        Columns = 20
        Rows = 1
    End Sub

    ''' <summary>
    ''' Gets the immediate parent form that this control is nested within
    ''' </summary>
    Private ReadOnly Property ImmediateParentForm() As Form
        Get
            ' FindForm gives Nothing when the control is not placed on a form; Focus, InsideHeight
            ' and InsideWidth use the result without a check, so they expect the control to be
            ' hosted on a form.
            Return Me.FindForm()
        End Get
    End Property

    ''' <summary>
    ''' Shared flag whose value is True for every instance.
    ''' </summary>
    Public Shared ReadOnly Property CreatesWindow() As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Try to place the contained form in the closest HT window
    ''' </summary>
    Public Function AddToParent(ByVal parent As Object) As Errors Implements IWidget.AddToParent
        ''This is handled by the panel that hosts this
        Return Errors.ERR_BPLUS_NOTIMPLEMENTED
    End Function
    ''' <summary>
    ''' Returns the Widget name
    ''' </summary>
    Public Shared ReadOnly Property WidgetName() As String
        Get
            ' Serves as the help key passed to ShowContextHelp by the mouse and F1 handlers below,
            ' and matches the default Title set in Initialize.
            Return "DateTimePicker"
        End Get
    End Property
#End Region
#Region "FontSize"
    ''' <summary>
    ''' The getter derives the spec from the m_hFont handle rather than from the Font property; the
    ''' setter passes that same handle to WidgetCreateFont and assigns the returned Font to this
    ''' control.
    ''' </summary>
    Public Property FONTS() As String
        Get
            Return WidgetManagement.WidgetGetFontSpec(m_hFont)
        End Get
        Set(ByVal value As String)
            Font = WidgetManagement.WidgetCreateFont(value, m_hFont)
        End Set
    End Property
    ''' <summary>
    ''' Native font handle, starting as IntPtr.Zero; within this class it is touched only by the two
    ''' WidgetManagement calls in FONTS.
    ''' </summary>
    Private m_hFont As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Alias of FONTS; this is the name listed in VisibleProperties, so FONTS itself is hidden from
    ''' the property grid while staying callable.
    ''' </summary>
    Public Property FontSize() As String
        Get
            Return FONTS
        End Get
        Set(ByVal value As String)
            Me.FONTS = value
        End Set
    End Property
    ''' <summary>
    ''' Passes straight through to the base Font; FONTS assigns the created font through this
    ''' property.
    ''' </summary>
    Public Overloads Overrides Property Font() As Font
        Get
            Return MyBase.Font
        End Get
        Set(ByVal value As Font)
            MyBase.Font = value
        End Set
    End Property
#End Region
#Region "Visible Property Filter"
    ''' <summary>
    ''' Keeps a descriptor only when its name is in VisibleProperties and it is browsable, so a
    ''' listed name whose descriptor is not browsable is still dropped. A listed name with no
    ''' descriptor on this type adds nothing. For example, an input of BackColor, Background and
    ''' Title yields Background and Title.
    ''' </summary>
    Private Function FilterProperties(ByVal pdc As PropertyDescriptorCollection) As PropertyDescriptorCollection
        ' Copies the names into a list so each descriptor can be checked with Contains.
        Dim keepers As New List(Of String)
        For Each s As String In VisibleProperties
            keepers.Add(s)
        Next
        ' A new collection is filled instead of removing entries from pdc.
        Dim result As New PropertyDescriptorCollection(New PropertyDescriptor() {})
        For Each pd As PropertyDescriptor In pdc
            If (keepers.Contains(pd.Name) AndAlso pd.IsBrowsable) Then
                ' Skips a descriptor that is already present, so the result holds each descriptor
                ' once.
                If Not result.Contains(pd) Then
                    result.Add(pd)
                End If
            End If
        Next
        Return result
    End Function


#End Region
#Region "ICustomTypeDescriptor"
    ''' <summary>
    ''' Passing True for noCustomTypeDesc makes TypeDescriptor read the class metadata directly
    ''' instead of calling back into this ICustomTypeDescriptor implementation, which would
    ''' otherwise recurse.
    ''' </summary>
    Function GetAttributes() As System.ComponentModel.AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
        Return TypeDescriptor.GetAttributes(Me, True)
    End Function

    Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
        Return TypeDescriptor.GetClassName(Me, True)
    End Function

    Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName
        Return TypeDescriptor.GetComponentName(Me, True)
    End Function

    Function GetConverter() As System.ComponentModel.TypeConverter Implements ICustomTypeDescriptor.GetConverter
        Return TypeDescriptor.GetConverter(Me, True)
    End Function

    Function GetDefaultEvent() As System.ComponentModel.EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent
        Return TypeDescriptor.GetDefaultEvent(Me, True)
    End Function

    Function GetDefaultProperty() As System.ComponentModel.PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
        Return TypeDescriptor.GetDefaultProperty(Me, True)
    End Function

    Function GetEditor(ByVal editorBaseType As System.Type) As Object Implements ICustomTypeDescriptor.GetEditor
        Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function

    Function GetEvents(ByVal attributes() As System.Attribute) As System.ComponentModel.EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, attributes, True)
    End Function

    Function GetEvents() As System.ComponentModel.EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)
    End Function

    Function GetProperties(ByVal attributes() As System.Attribute) As System.ComponentModel.PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        ' Only the property queries are filtered; attributes, events, converter and editor come
        ' back unchanged.
        Return FilterProperties(TypeDescriptor.GetProperties(Me, attributes, True))
    End Function

    Function GetProperties() As System.ComponentModel.PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        Return FilterProperties(TypeDescriptor.GetProperties(Me, True))
    End Function

    ''' <summary>
    ''' Every descriptor, filtered or not, is resolved against this control, so the grid reads and
    ''' writes values directly on it.
    ''' </summary>
    Function GetPropertyOwner(ByVal pd As System.ComponentModel.PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
        Return Me
    End Function


#End Region
#Region "Widget properties"
    ''' <summary>
    ''' Maps the widget's Background attribute onto the control's BackColor.
    ''' </summary>
    Public Property Background() As Color Implements IDialogAttributes.Background
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal value As Color)
            MyBase.BackColor = value
        End Set
    End Property

    ''' <summary>
    ''' Read only by the Paint handler; changing it does not invalidate the control, so the border
    ''' appears or disappears on the next repaint.
    ''' </summary>
    Private m_border As Boolean = True
    Public Property Border() As Boolean Implements IDialogAttributes.Border
        Get
            Return m_border
        End Get
        Set(ByVal value As Boolean)
            m_border = value
        End Set
    End Property
    ''' <summary>
    ''' Wrap System.Windows.Forms.Control.Focused
    ''' </summary>
    Public Property Focus() As Boolean Implements IGenericAttributes.Focus
        Get
            ' Reports real keyboard focus; the setter below uses the opposite sense for its value.
            Return Me.Focused
        End Get
        Set(ByVal value As Boolean)
            ' When the hosting form is a ContainedForm, its ApplicationFocus flag is set to the
            ' inverse of the assigned value before the form is shown or hidden.
            Dim cf As ContainedForm = TryCast(Me.ImmediateParentForm, ContainedForm)
            If cf IsNot Nothing Then
                cf.ApplicationFocus = Not value
            End If
            ' False shows the hosting form and gives this control keyboard focus through
            ' MyBase.Focus, because Me.Focus now names this property. True hides the form and
            ' moves focus to the HT Basic window.
            If value = False Then
                Me.ImmediateParentForm.Show()
                MyBase.Focus()
            Else
                Me.ImmediateParentForm.Hide()
                WidgetManagement.BPW_FocusHTBasicWindow()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Fixed string returned by the read-only Version attribute.
    ''' </summary>
    Private Const m_Version As String = "10.0"
    ''' <summary>
    ''' Attributes of which, when used, will result in display
    ''' </summary>
    Private VisibleProperties As String() = New String() {"Background", "Border", "Closeable", "FontSize", "Columns", _
                                                          "Height", "HelpFile", "HelpTopic", "InsideHeight", "InsideWidth", _
                                                          "Justification", "Maximizable", "Minimizable", "Movable", "Pen", _
                                                          "Resizable", "StackingOrder", "SystemMenu", "SystemMenuCount", "SystemMenuEvent", _
                                                          "Title", "UserData", "DateTimeString", "Version", "Width", "X", "Y", "Visible", "Location", "Size", "Name",
                                                          "IsChecked", "DisplayCheckBox", "FormatString", "MinDateString", "MaxDateString", "Second", "Minute", "Hour", "Year", "Month", _
                                                          "Day", "TimeString", "DateString", "DisplayUpDown", "DayOfWeek"}

    ''' <summary>
    ''' Height, Width, X and Y report and change the dialog geometry kept by WidgetSharedLibrary,
    ''' not the base Control bounds.
    ''' </summary>
    Public Property Height() As Integer Implements IDialogAttributes.Height
        Get
            Return WidgetSharedLibrary.DialogHeight(Me)
        End Get
        Set(ByVal value As Integer)
            WidgetSharedLibrary.DialogHeight(Me) = value
        End Set
    End Property

    Private m_helpFile As String = ""
    Public Property HelpFile() As String Implements IGenericAttributes.HelpFile
        Get
            Return m_helpFile
        End Get
        Set(ByVal value As String)
            m_helpFile = value
        End Set
    End Property
    Private m_helpTopic As String = ""
    Public Property HelpTopic() As String Implements IGenericAttributes.HelpTopic
        Get
            Return m_helpTopic
        End Get
        Set(ByVal value As String)
            m_helpTopic = value
        End Set
    End Property

    ''' <summary>
    ''' For a level-0 widget, as judged by WidgetSharedLibrary, the hosting form's client height is
    ''' used. For example, a control with client height 20 on a form with client height 300 reports
    ''' 300.
    ''' </summary>
    Public ReadOnly Property InsideHeight() As Integer Implements IGenericAttributes.InsideHeight
        Get
            Dim result As Integer = Me.ClientSize.Height
            If WidgetSharedLibrary.IsLevel0Widget(Me) Then
                result = Me.ImmediateParentForm.ClientSize.Height
            End If
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Same rule as InsideHeight, applied to the width.
    ''' </summary>
    Public ReadOnly Property InsideWidth() As Integer Implements IGenericAttributes.InsideWidth
        Get
            Dim result As Integer = Me.ClientSize.Width
            If WidgetSharedLibrary.IsLevel0Widget(Me) Then
                result = Me.ImmediateParentForm.ClientSize.Width
            End If
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Always reports False, and assigned values are discarded.
    ''' </summary>
    Public Property RestoreScreen() As Boolean Implements IGenericAttributes.RestoreScreen
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property
    ''' <summary>
    ''' The position in the parent's Controls collection, which sets Windows Forms z-order with 0 on
    ''' top. Without a parent the getter gives -1 and the setter does nothing.
    ''' </summary>
    Public Property StackingOrder() As Integer Implements IGenericAttributes.StackingOrder
        Get
            If Me.Parent IsNot Nothing Then
                Return Me.Parent.Controls.IndexOf(Me)
            Else
                Return -1
            End If
        End Get
        Set(ByVal value As Integer)
            If Me.Parent IsNot Nothing Then
                Me.Parent.Controls.SetChildIndex(Me, value)
            End If
        End Set
    End Property
    Private m_userData As String = ""
    Public Property UserData() As String Implements IGenericAttributes.UserData
        Get
            Return m_userData
        End Get
        Set(ByVal value As String)
            m_userData = value
        End Set
    End Property

    Public ReadOnly Property Version() As String Implements IGenericAttributes.Version
        Get
            Return m_Version
        End Get
    End Property

    ''' <summary>
    ''' Holds the last assigned visibility. It is read only in design mode, where the value is
    ''' stored without affecting the design surface.
    ''' </summary>
    Private m_Visible As Boolean = True
    Public Shadows Property Visible() As Boolean Implements IGenericAttributes.Visible
        Get
            ' At design time the stored flag is returned; at run time the real base visibility is
            ' returned, which can differ from m_Visible.
            If Me.DesignMode Then
                Return m_Visible
            End If
            Return MyBase.Visible
        End Get
        Set(ByVal value As Boolean)
            m_Visible = value
            If Not Me.DesignMode Then
                ' At run time visibility is applied through WidgetSharedLibrary rather than by
                ' setting the base Visible directly.
                WidgetSharedLibrary.Visible(Me) = value
            End If
        End Set
    End Property

    Public Property Width() As Integer Implements IDialogAttributes.Width
        Get
            Return WidgetSharedLibrary.DialogWidth(Me)
        End Get
        Set(ByVal value As Integer)
            WidgetSharedLibrary.DialogWidth(Me) = value
        End Set
    End Property
    ''' <summary>
    ''' Built from the delegated Width and Height, so it reflects the dialog dimensions. Setting it
    ''' makes two separate calls, width first and then height.
    ''' </summary>
    Public Overloads Property Size() As Size
        Get
            Return New Size(Me.Width, Me.Height)
        End Get
        Set(ByVal value As Size)
            Me.Width = value.Width
            Me.Height = value.Height
        End Set
    End Property
    Public Property X() As Integer Implements IDialogAttributes.X
        Get
            Return WidgetSharedLibrary.DialogX(Me)
        End Get
        Set(ByVal value As Integer)
            WidgetSharedLibrary.DialogX(Me) = value
        End Set
    End Property

    Public Property Y() As Integer Implements IDialogAttributes.Y
        Get
            Return WidgetSharedLibrary.DialogY(Me)
        End Get
        Set(ByVal value As Integer)
            WidgetSharedLibrary.DialogY(Me) = value
        End Set
    End Property

    Public Property Maximizable() As Boolean Implements IDialogAttributes.Maximizable
        Get
            Return WidgetSharedLibrary.Maximizable(Me)
        End Get
        Set(ByVal value As Boolean)
            WidgetSharedLibrary.Maximizable(Me) = value
        End Set
    End Property
    Public Property Minimizable() As Boolean Implements IDialogAttributes.Minimizable
        Get
            Return WidgetSharedLibrary.Minimizable(Me)
        End Get
        Set(ByVal value As Boolean)
            WidgetSharedLibrary.Minimizable(Me) = value
        End Set
    End Property
    Public Property Movable() As Boolean Implements IDialogAttributes.Movable
        Get
            Return WidgetSharedLibrary.Movable(Me)
        End Get
        Set(ByVal value As Boolean)
            WidgetSharedLibrary.Movable(Me) = value
        End Set
    End Property
    Public Property Resizable() As Boolean Implements IDialogAttributes.Resizable
        Get
            Return WidgetSharedLibrary.Resizable(Me)
        End Get
        Set(ByVal value As Boolean)
            WidgetSharedLibrary.Resizable(Me) = value
        End Set
    End Property

    Public Property SystemMenu() As String() Implements IDialogAttributes.SystemMenu
        Get
            Return WidgetSharedLibrary.SystemMenu(Me)
        End Get
        Set(ByVal value As String())
            WidgetSharedLibrary.SystemMenu(Me) = value
        End Set
    End Property
    ''' <summary>
    ''' Exposes only the first system menu entry and gives String.Empty when the menu is empty. The
    ''' setter replaces the whole menu with one item: a menu of "A" and "B" reads as "A", and
    ''' assigning "C" leaves only "C".
    ''' </summary>
    Public Property S_SYS_MENU() As String Implements IDialogAttributes.S_SYS_MENU
        Get
            If SystemMenu.Length = 0 Then Return String.Empty
            Return SystemMenu(0) ''UI Designer only supports one!!!!
        End Get
        Set(ByVal value As String)
            Dim result As New List(Of String)
            result.Add(value)
            SystemMenu = result.ToArray()
        End Set
    End Property
    ''' <summary>
    ''' Array form of the same menu; it reads and writes SystemMenu unchanged.
    ''' </summary>
    Public Property A_SYS_MENU() As String() Implements IDialogAttributes.A_SYS_MENU
        Get
            Return SystemMenu
        End Get
        Set(ByVal value As String())
            SystemMenu = value
        End Set
    End Property
    Public ReadOnly Property SystemMenuCount() As Integer Implements IDialogAttributes.SystemMenuCount
        Get
            Return WidgetSharedLibrary.SystemMenuCount(Me)
        End Get
    End Property
    Public ReadOnly Property SystemMenuEvent() As Integer Implements IDialogAttributes.SystemMenuEvent
        Get
            Return WidgetSharedLibrary.SystemMenuEvent(Me)
        End Get
    End Property

    Public Property Title() As String Implements IDialogAttributes.Title
        Get
            Return WidgetSharedLibrary.DialogTitle(Me)
        End Get
        Set(ByVal value As String)
            WidgetSharedLibrary.DialogTitle(Me) = value
        End Set
    End Property

    ''' <summary>
    ''' Not part of the dialog interface but stored the same way, through the library's Closable
    ''' member.
    ''' </summary>
    Public Property Closeable() As Boolean
        Get
            Return WidgetSharedLibrary.Closable(Me)
        End Get
        Set(ByVal value As Boolean)
            WidgetSharedLibrary.Closable(Me) = value
        End Set
    End Property
    Public Property Columns() As Integer
        Get
            Return WidgetSharedLibrary.DialogColumns(Me)
        End Get
        Set(ByVal value As Integer)
            WidgetSharedLibrary.DialogColumns(Me) = value
        End Set
    End Property
    ''' <summary>
    ''' Maps the widget's Pen attribute onto ForeColor, edited in the grid with a colour-name editor
    ''' and converter.
    ''' </summary>
    <Category("Appearance")> _
    <Editor(GetType(PhysicalPenColorUITypeEditor), GetType(System.Drawing.Design.UITypeEditor)), _
    TypeConverter(GetType(ColorNameTypeConverter))> _
    Public Shadows Property Pen() As Color
        Get
            Return ForeColor
        End Get
        Set(ByVal value As Color)
            ForeColor = value
        End Set
    End Property
    Public Property Rows() As Integer
        Get
            Return WidgetSharedLibrary.DialogRows(Me)
        End Get
        Set(ByVal value As Integer)
            WidgetSharedLibrary.DialogRows(Me) = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the displayed Text, so its layout follows Format. The setter parses with
    ''' the current culture and silently ignores unparseable input. A parsed value outside MinDate
    ''' to MaxDate is still rejected with an exception by the base Value setter.
    ''' </summary>
    Public Property DateTimeString() As String
        Get
            Return Me.Text
        End Get
        Set(ByVal value As String)
            Dim dt As Date
            If DateTime.TryParse(value, dt) Then
                Me.Value = dt
            End If
        End Set
    End Property
    ''' <summary>
    ''' Replaces only the calendar date and keeps the current time of day. A string holding only a
    ''' time parses to today's date, so such input moves Value to today.
    ''' </summary>
    Public Property DateString() As String
        Get
            Return Me.Value.Date.ToShortDateString()
        End Get
        Set(ByVal value As String)
            Dim dt As Date
            If DateTime.TryParse(value, dt) Then
                Me.Value = New Date(dt.Year, dt.Month, dt.Day, Me.Value.Hour, Me.Value.Minute, Me.Value.Second, Me.Value.Millisecond)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Replaces only the time of day. The getter drops seconds, so writing back what was read
    ''' clears seconds and milliseconds: 10:15:42.500 reads as 10:15 and writes back as
    ''' 10:15:00.000.
    ''' </summary>
    Public Property TimeString() As String
        Get
            Return Me.Value.ToShortTimeString()
        End Get
        Set(ByVal value As String)
            Dim dt As Date
            If DateTime.TryParse(value, dt) Then
                Me.Value = New Date(Me.Value.Year, Me.Value.Month, Me.Value.Day, dt.Hour, dt.Minute, dt.Second, dt.Millisecond)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Each component setter builds a new Date from the current Value and raises an exception when
    ''' the combination is invalid. For example, with Value on day 31, setting Month to 4 fails
    ''' because that month has 30 days. When changing several parts, order the calls so that each
    ''' intermediate date is valid.
    ''' </summary>
    Public Property Day() As Integer
        Get
            Return Me.Value.Day
        End Get
        Set(ByVal value As Integer)
            Me.Value = New Date(Me.Value.Year, Me.Value.Month, value, Me.Value.Hour, Me.Value.Minute, Me.Value.Second, Me.Value.Millisecond)
        End Set
    End Property
    ''' <summary>
    ''' Derived from Value; it has no setter and changes only when the date changes.
    ''' </summary>
    Public ReadOnly Property DayOfWeek() As System.DayOfWeek
        Get
            Return Me.Value.DayOfWeek
        End Get
    End Property

    ''' <summary>
    ''' Only Day is carried over, so moving from day 31 to a shorter month requires lowering Day
    ''' first.
    ''' </summary>
    Public Property Month() As Integer
        Get
            Return Me.Value.Month
        End Get
        Set(ByVal value As Integer)
            Me.Value = New Date(Me.Value.Year, value, Me.Value.Day, Me.Value.Hour, Me.Value.Minute, Me.Value.Second, Me.Value.Millisecond)
        End Set
    End Property
    ''' <summary>
    ''' Fails when Value is on 29 February and the new year is not a leap year.
    ''' </summary>
    Public Property Year() As Integer
        Get
            Return Me.Value.Year
        End Get
        Set(ByVal value As Integer)
            Me.Value = New Date(value, Me.Value.Month, Me.Value.Day, Me.Value.Hour, Me.Value.Minute, Me.Value.Second, Me.Value.Millisecond)
        End Set
    End Property
    ''' <summary>
    ''' Accepts 0 to 23; the date and the other time parts are kept.
    ''' </summary>
    Public Property Hour() As Integer
        Get
            Return Me.Value.Hour
        End Get
        Set(ByVal value As Integer)
            Me.Value = New Date(Me.Value.Year, Me.Value.Month, Me.Value.Day, value, Me.Value.Minute, Me.Value.Second, Me.Value.Millisecond)
        End Set
    End Property
    ''' <summary>
    ''' Accepts 0 to 59, as Second does below.
    ''' </summary>
    Public Property Minute() As Integer
        Get
            Return Me.Value.Minute
        End Get
        Set(ByVal value As Integer)
            Me.Value = New Date(Me.Value.Year, Me.Value.Month, Me.Value.Day, Me.Value.Hour, value, Me.Value.Second, Me.Value.Millisecond)
        End Set
    End Property
    Public Property Second() As Integer
        Get
            Return Me.Value.Second
        End Get
        Set(ByVal value As Integer)
            Me.Value = New Date(Me.Value.Year, Me.Value.Month, Me.Value.Day, Me.Value.Hour, Me.Value.Minute, value, Me.Value.Millisecond)
        End Set
    End Property
    ''' <summary>
    ''' Accepts 0 to 999; it is not listed in VisibleProperties, so it is reachable only from code.
    ''' </summary>
    Public Property Millisecond() As Integer
        Get
            Return Me.Value.Millisecond
        End Get
        Set(ByVal value As Integer)
            Me.Value = New Date(Me.Value.Year, Me.Value.Month, Me.Value.Day, Me.Value.Hour, Me.Value.Minute, Me.Value.Second, value)
        End Set
    End Property

    ''' <summary>
    ''' The getter drops the time part. The setter ignores text that does not parse, keeps any
    ''' parsed time, and is rejected by the base control when the new maximum falls below MinDate.
    ''' </summary>
    Public Property MaxDateString() As String
        Get
            Return Me.MaxDate.ToShortDateString()
        End Get
        Set(ByVal value As String)
            Dim dt As Date
            If DateTime.TryParse(value, dt) Then
                Me.MaxDate = dt
            End If
        End Set
    End Property
    ''' <summary>
    ''' Mirror of MaxDateString; a parsed minimum above MaxDate is rejected by the base control.
    ''' </summary>
    Public Property MinDateString() As String
        Get
            Return Me.MinDate.ToShortDateString()
        End Get
        Set(ByVal value As String)
            Dim dt As Date
            If DateTime.TryParse(value, dt) Then
                Me.MinDate = dt
            End If
        End Set
    End Property
    ''' <summary>
    ''' Despite the name, this passes the DateTimePickerFormat enumeration through to Format rather
    ''' than a custom format string.
    ''' </summary>
    Public Property FormatString() As DateTimePickerFormat
        Get
            Return Me.Format
        End Get
        Set(ByVal value As DateTimePickerFormat)
            Me.Format = value
        End Set
    End Property
    Public Property DisplayCheckBox() As Boolean
        Get
            Return Me.ShowCheckBox
        End Get
        Set(ByVal value As Boolean)
            Me.ShowCheckBox = value
        End Set
    End Property
    ''' <summary>
    ''' Checked has a visible effect only when DisplayCheckBox is on.
    ''' </summary>
    Public Property IsChecked() As Boolean
        Get
            Return Me.Checked
        End Get
        Set(ByVal value As Boolean)
            Me.Checked = value
        End Set
    End Property
    Public Property DisplayUpDown() As Boolean
        Get
            Return Me.ShowUpDown
        End Get
        Set(ByVal value As Boolean)
            Me.ShowUpDown = value
        End Set
    End Property
#End Region

#Region "HELP ."
    ''' <summary>
    ''' Displays the standard WIDGET help screen when the right mouse button is clicked on a Widget.
    ''' </summary>
    Private Sub WDateTimePicker_MouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseClick
        ' A right click shows context help only when WidgetManagement allows it on right click,
        ' keyed by WidgetName.
        If e.Button = Windows.Forms.MouseButtons.Right AndAlso WidgetManagement.ShowContextHelpOnRightClick() Then _
            WidgetSharedLibrary.ShowContextHelp(Me, WDateTimePicker.WidgetName)
        ' Every click, of any button, ends by setting the Focus property to False, which shows the
        ' hosting form and gives this control focus.
        Me.Focus = False
    End Sub
    ''' <summary>
    ''' Add F1 to list of input keys
    ''' </summary>
    Protected Overloads Overrides Function IsInputKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        ' Treating F1 as an input key makes the control receive it as an ordinary keystroke, so
        ' OnKeyDown below sees it.
        If (keyData = Keys.F1) Then Return True
        Return MyBase.IsInputKey(keyData)
    End Function
    ''' <summary>
    ''' Display on-line context help 
    ''' </summary>
    Protected Overloads Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        ' Help is shown before the base call, and the base call always runs, so KeyDown handlers
        ' still receive F1 and every other key.
        If e.KeyData = Keys.F1 AndAlso WidgetManagement.ShowContextHelpOnF1() Then _
            WidgetSharedLibrary.ShowContextHelp(Me, WDateTimePicker.WidgetName)
        MyBase.OnKeyDown(e)
    End Sub
    ''' <summary>
    ''' Renders a basic border, this does not handle the CDE 3D style
    ''' </summary>
    Private Sub WDateTimePicker_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' The width and height are reduced by one so the right and bottom edges fall inside the
        ' control: a 100 by 20 display area gives a 99 by 19 rectangle.
        If m_border Then
            CustomDrawing.RenderBorder(e.Graphics, New Rectangle(Me.DisplayRectangle.X, Me.DisplayRectangle.Y, Me.DisplayRectangle.Width - 1, Me.DisplayRectangle.Height - 1), Color.Empty)
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Hidden from the grid, so FilterProperties drops it even though it is listed in
    ''' VisibleProperties. When the control is sited with a non-empty site name, the getter first
    ''' copies that name onto the control. The setter writes both the control and the site, keeping
    ''' the two in step.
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
End Class
