''' <summary>
''' The MENU BUTTON widget: an item of a PULLDOWN MENU.
''' </summary>
Public Class WMenuButton
    Inherits ToolStripMenuItem
    Implements IWidget
    Implements System.ComponentModel.ICustomTypeDescriptor

    ''' <summary>
    ''' Shared, so the name can be read from the type before any item exists. It matches the widget
    ''' name given in the class summary.
    ''' </summary>
    Shared ReadOnly Property WidgetName() As String
        Get
            Return "MENU BUTTON"
        End Get
    End Property

    ''' <summary>
    ''' Starts at 0 and holds whatever ID is assigned. Nothing in this class checks the Short range
    ''' or whether the value is unique.
    ''' </summary>
    Private m_ID As Short = 0
    ''' <summary>
    ''' Starts at 0 and is kept apart from m_ID. It changes only through SysID.
    ''' </summary>
    Private m_SysID As Short = 0

    ''' <summary>
    ''' A plain backing-field property with no validation, so a duplicate or negative ID is stored
    ''' as given.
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
    ''' Both the getter and the setter pass Me and the name to WidgetSharedLibrary. What happens for
    ''' an unknown name or a wrongly typed value is therefore decided there, not in this class.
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
    ''' Passes the same (Me, name) pair as Attribute, so the type reported for a name comes from the
    ''' same place that reads and writes it.
    ''' </summary>
    Public ReadOnly Property AttributeType(ByVal name As String) As System.Type Implements IWidget.AttributeType
        Get
            Return WidgetSharedLibrary.AttributeType(Me, name)
        End Get
    End Property

    ''' <summary>
    ''' Delegated like Attribute, so the answer for a given name depends on WidgetSharedLibrary and
    ''' not on this class.
    ''' </summary>
    Public ReadOnly Property HasAttribute(ByVal name As String) As Boolean Implements IWidget.HasAttribute
        Get
            Return WidgetSharedLibrary.HasAttribute(Me, name)
        End Get
    End Property

    ''' <summary>
    ''' Builds a new array on each call, so a caller that changes the array does not change the
    ''' widget. The only entry is "Label", the one property this class adds.
    ''' </summary>
    Public ReadOnly Property PropertyNames() As String() Implements IWidget.PropertyNames
        Get
            Return New String() {"Label"}
        End Get
    End Property

    ''' <summary>
    ''' The text the item shows.
    ''' </summary>
    Public Property Label() As String
        Get
            ' Mono leaves a new item's Text Nothing; the label is empty then.
            If Text Is Nothing Then Return String.Empty
            Return Text
        End Get
        Set(ByVal value As String)
            ' Assigning Nothing here leaves Text Nothing, and the getter above then reports an
            ' empty label again.
            Text = value
        End Set
    End Property

    ''' <summary>
    ''' The item goes in the drop-down of its parent, a PULLDOWN MENU.
    ''' </summary>
    Public Function AddToParent(ByVal parent As Object) As Errors Implements IWidget.AddToParent
        ' TryCast yields Nothing instead of throwing for a wrong type or a Nothing parent. A
        ' WPullDownMenu passes, because it inherits ToolStripMenuItem. So does any other
        ' ToolStripMenuItem, including a WMenuButton or WMenuToggle. A form or panel takes the
        ' ERR_BPLUS_BADPARENT branch, and the item is left unattached.
        Dim menu As ToolStripMenuItem = TryCast(parent, ToolStripMenuItem)
        If menu Is Nothing Then Return Errors.ERR_BPLUS_BADPARENT
        ' Items appear in the drop-down in the order they are added. Adding three buttons A, B, C
        ' gives A at index 0 and C at index 2.
        menu.DropDownItems.Add(Me)
        Return Errors.ERR_NO_ERROR
    End Function

    ''' <summary>
    ''' Empty: the label and the IDs are all set through properties, so there is nothing left to
    ''' prepare here.
    ''' </summary>
    Public Sub Initialize() Implements IWidget.Initialize
    End Sub

    ''' <summary>
    ''' Choosing the item tells the interpreter, as a PUSHBUTTON's click does.
    ''' </summary>
    Private Sub WMenuButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Click
        ' The Handles clause ties this handler to the item's own Click, so each click is logged
        ' with 0 and "ACTIVATED". Changing Label in code raises no Click, so nothing is logged
        ' then.
        WidgetManagement.BPW_log_event(Me, 0, "ACTIVATED")
    End Sub

#Region "ICustomTypeDescriptor"
    ' The SYSTEM widget reads the class name of each widget it creates through this interface.
    Public Function GetAttributes() As System.ComponentModel.AttributeCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetAttributes
        ' Each method in this region passes True as the last argument. That tells TypeDescriptor
        ' to ignore this object's custom descriptor. Without it, TypeDescriptor would call back
        ' into these same methods and recurse.
        Return System.ComponentModel.TypeDescriptor.GetAttributes(Me, True)
    End Function
    Public Function GetClassName() As String Implements System.ComponentModel.ICustomTypeDescriptor.GetClassName
        ' With the custom descriptor skipped, the name comes from the runtime type, so it is
        ' WMenuButton's own class name.
        Return System.ComponentModel.TypeDescriptor.GetClassName(Me, True)
    End Function
    Public Function GetComponentName() As String Implements System.ComponentModel.ICustomTypeDescriptor.GetComponentName
        ' Comes from the component's site. An item that is not sited has no component name.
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
        ' Returns the item itself for every descriptor, so property changes made through a
        ' descriptor land on this WMenuButton.
        Return Me
    End Function
#End Region

End Class
