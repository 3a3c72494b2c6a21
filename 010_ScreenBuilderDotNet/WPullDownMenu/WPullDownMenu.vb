''' <summary>
''' The PULLDOWN MENU widget: a menu on the menu strip of a panel or window. The MENU BUTTON, MENU
''' TOGGLE and MENU SEPARATOR widgets are the items of its drop-down.
''' </summary>
Public Class WPullDownMenu
    Inherits ToolStripMenuItem
    Implements IWidget
    Implements System.ComponentModel.ICustomTypeDescriptor

    ''' <summary>
    ''' Starts at 0 and is stored as assigned. The order of the fields against the constructor does
    ''' not matter, because the constructor does not read them.
    ''' </summary>
    Private m_ID As Short = 0
    ''' <summary>
    ''' Starts at 0 and changes only through SysID.
    ''' </summary>
    Private m_SysID As Short = 0

    ''' <summary>
    ''' Name and Text are both set here, so a new menu is never without a name or a caption.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' The Screen Builder numbers new menus by appending to this name.
        Name = "PullDownMenu"
        ' Copies the name, so a new menu shows "PullDownMenu" until Label is set.
        Text = Name
    End Sub

    ''' <summary>
    ''' Shared, readable from the type alone. It matches the widget name in the class summary.
    ''' </summary>
    Shared ReadOnly Property WidgetName() As String
        Get
            Return "PULLDOWN MENU"
        End Get
    End Property

    ''' <summary>
    ''' Backing-field property with no validation.
    ''' </summary>
    Public Property ID() As Short Implements IWidget.ID
        Get
            Return m_ID
        End Get
        Set(ByVal Value As Short)
            m_ID = Value
        End Set
    End Property

    Public Property SysID() As Short Implements IWidget.SysID
        Get
            Return m_SysID
        End Get
        Set(ByVal Value As Short)
            m_SysID = Value
        End Set
    End Property

    ''' <summary>
    ''' Forwards with Me to WidgetSharedLibrary, which decides what unknown names and bad values do.
    ''' </summary>
    Public Property Attribute(ByVal name As String) As Object Implements IWidget.Attribute
        Get
            Return WidgetSharedLibrary.Attribute(Me, name)
        End Get
        Set(ByVal value As Object)
            WidgetSharedLibrary.Attribute(Me, name) = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the same (Me, name) lookup as Attribute.
    ''' </summary>
    Public ReadOnly Property AttributeType(ByVal name As String) As System.Type Implements IWidget.AttributeType
        Get
            Return WidgetSharedLibrary.AttributeType(Me, name)
        End Get
    End Property

    ''' <summary>
    ''' Delegated the same way as Attribute.
    ''' </summary>
    Public ReadOnly Property HasAttribute(ByVal name As String) As Boolean Implements IWidget.HasAttribute
        Get
            Return WidgetSharedLibrary.HasAttribute(Me, name)
        End Get
    End Property

    Public ReadOnly Property PropertyNames() As String() Implements IWidget.PropertyNames
        Get
            ' Built anew on each call. The only entry is "Label", the property this class adds.
            Return New String() {"Label"}
        End Get
    End Property

    ''' <summary>
    ''' The text the menu shows.
    ''' </summary>
    Public Property Label() As String
        Get
            ' Unlike the menu items, there is no Nothing check here. The constructor has already
            ' set Text, so a new menu's label starts as "PullDownMenu".
            Return Text
        End Get
        Set(ByVal value As String)
            Text = value
        End Set
    End Property

    ''' <summary>
    ''' The menu goes on the parent's menu strip, which is made when the parent has none yet.
    ''' </summary>
    Public Function AddToParent(ByVal parent As Object) As Errors Implements IWidget.AddToParent
        ' The parent must be a Control. A ToolStripMenuItem, such as another PULLDOWN MENU, is not
        ' a Control, so a menu cannot go inside a menu. It returns ERR_BPLUS_BADPARENT, as Nothing
        ' does.
        Dim p As Control = TryCast(parent, Control)
        If p Is Nothing Then Return Errors.ERR_BPLUS_BADPARENT
        ' Stays Nothing unless a direct child of the parent is a CustomMenuStrip.
        Dim strip As CustomMenuStrip = Nothing
        ' Only the parent's direct children are searched. The loop does not stop at a match, so if
        ' there are several CustomMenuStrip children, the last one in Controls is used.
        For Each c As Control In p.Controls
            If TypeOf c Is CustomMenuStrip Then strip = CType(c, CustomMenuStrip)
        Next
        ' The first menu added to a window creates the strip, and later menus reuse it. Example:
        ' menus File then Edit on a window with no strip give one new strip holding File at index
        ' 0 and Edit at index 1.
        If strip Is Nothing Then
            strip = New CustomMenuStrip
            ' The strip is added to the parent before the menu goes on it, so the parent owns the
            ' strip from then on.
            p.Controls.Add(strip)
        End If
        ' Items go left to right in the order their AddToParent calls run.
        strip.Items.Add(Me)
        Return Errors.ERR_NO_ERROR
    End Function

    ''' <summary>
    ''' Empty: the constructor has already set the name and caption.
    ''' </summary>
    Public Sub Initialize() Implements IWidget.Initialize
    End Sub

#Region "ICustomTypeDescriptor"
    ' The SYSTEM widget reads the class name of each widget it creates through this interface.
    Public Function GetAttributes() As System.ComponentModel.AttributeCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetAttributes
        ' True skips this object's own descriptor, which keeps TypeDescriptor from calling back
        ' into these methods.
        Return System.ComponentModel.TypeDescriptor.GetAttributes(Me, True)
    End Function
    Public Function GetClassName() As String Implements System.ComponentModel.ICustomTypeDescriptor.GetClassName
        ' Taken from the runtime type, so it is WPullDownMenu's class name.
        Return System.ComponentModel.TypeDescriptor.GetClassName(Me, True)
    End Function
    Public Function GetComponentName() As String Implements System.ComponentModel.ICustomTypeDescriptor.GetComponentName
        ' Taken from the component's site. An unsited menu has none.
        Return System.ComponentModel.TypeDescriptor.GetComponentName(Me, True)
    End Function
    Public Function GetConverter() As System.ComponentModel.TypeConverter Implements System.ComponentModel.ICustomTypeDescriptor.GetConverter
        Return System.ComponentModel.TypeDescriptor.GetConverter(Me, True)
    End Function
    Public Function GetDefaultEvent() As System.ComponentModel.EventDescriptor Implements System.ComponentModel.ICustomTypeDescriptor.GetDefaultEvent
        Return System.ComponentModel.TypeDescriptor.GetDefaultEvent(Me, True)
    End Function
    Public Function GetDefaultProperty() As System.ComponentModel.PropertyDescriptor Implements System.ComponentModel.ICustomTypeDescriptor.GetDefaultProperty
        Return System.ComponentModel.TypeDescriptor.GetDefaultProperty(Me, True)
    End Function
    Public Function GetEditor(ByVal editorBaseType As System.Type) As Object Implements System.ComponentModel.ICustomTypeDescriptor.GetEditor
        Return System.ComponentModel.TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function
    Public Function GetEvents() As System.ComponentModel.EventDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetEvents
        Return System.ComponentModel.TypeDescriptor.GetEvents(Me, True)
    End Function
    Public Function GetEvents(ByVal attributes() As System.Attribute) As System.ComponentModel.EventDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetEvents
        Return System.ComponentModel.TypeDescriptor.GetEvents(Me, attributes, True)
    End Function
    Public Function GetProperties() As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
        Return System.ComponentModel.TypeDescriptor.GetProperties(Me, True)
    End Function
    Public Function GetProperties(ByVal attributes() As System.Attribute) As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
        Return System.ComponentModel.TypeDescriptor.GetProperties(Me, attributes, True)
    End Function
    Public Function GetPropertyOwner(ByVal pd As System.ComponentModel.PropertyDescriptor) As Object Implements System.ComponentModel.ICustomTypeDescriptor.GetPropertyOwner
        ' Every descriptor resolves to the menu itself.
        Return Me
    End Function
#End Region

End Class
