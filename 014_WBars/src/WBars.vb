' Defines the bars widget class, its constructor, and how it presents itself to the widget
' framework and the designer. The constructor builds the first bar and the scale control before
' any property that pushes values into them. Attributes requested by name are served by
' WidgetSharedLibrary. The custom type descriptor narrows the designer's property list to the
' names in VisibleProperties, so a public property shows only when it is listed there.
#Const BSDesign = True
#Region "Options"
Option Explicit On
Option Strict On
#End Region


#Region "Imports"
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design

Imports WidgetControl
#End Region


<ToolboxBitmap(GetType(WBars), "Bars.ico")> _
<Designer(GetType(CustomControlDesigner))> _
Public Class WBars
    Implements ICustomTypeDescriptor, IWidget, IGenericAttributes, IDialogAttributes

#Region "ICustomTypeDescriptor"

#Region "Variables"

    ''' <summary>
    ''' Chosen per bar through AlarmType.
    ''' </summary>
    Public Enum BarsAlarmType
        Beep
        [Event]
    End Enum

    ''' <summary>
    ''' Only stored and returned through ScrollIncrement.
    ''' </summary>
    Public Enum BarsScrollIncrement
        Bar
        Pixel
    End Enum

    ''' <summary>
    ''' The scale control beside the bars. Maximum, Minimum, ShowLabels, ShowValues, ShowLimits, the
    ''' limits colours and Orientation all write to it.
    ''' </summary>
    Friend WithEvents m_Limits As BarLimits

    Private m_ID As Int16

    Private m_SysID As Int16

#End Region


#Region "Member , [Name] Methods..."

    ''' <summary>
    ''' Order matters. m_bars needs a bar before InitializeComponent, and m_Limits must exist before
    ''' Maximum and Minimum, whose setters write to it. Orientation then calls ChangeOrientation and
    ''' ResizeBars, and AutoPosition turns scrolling off and fills the container.
    ''' </summary>
    Public Sub New()
        ' The first bar exists before InitializeComponent, which sets its value.
        m_bars = New List(Of SingleBar)
        m_bars.Add(New SingleBar(Me))
        InitializeComponent()
        InitializeLimits()
        Maximum = New NumberOrString(100)
        Minimum = New NumberOrString(0)
        ' BarWidth is set before Orientation, so the first ResizeBars already splits the space
        ' around a 20-pixel bar.
        BarWidth = 20
        Orientation = BarOrientation.Horizontal
        AutoPosition = True
    End Sub

    Private Sub InitializeLimits()
        ' Initializes the Limits control
        m_Limits = New BarLimits
        Me.Controls.Add(m_Limits)

        '  dock the widget at the left of the client area
        m_Limits.Dock = DockStyle.Left
        m_Limits.Name = "m_Limits"

        ' These copy the fields as they stand at this point. The constructor's later Maximum and
        ' Minimum calls replace Max and Min.
        m_Limits.Max = Maximum
        m_Limits.Min = Minimum
        m_Limits.LimitsPen = LimitsPen
        m_Limits.ShowLabels = ShowLabels
        m_Limits.ShowValues = ShowValues

    End Sub


#End Region

    ''' <summary>
    ''' FindForm returns Nothing when the control is not on a form, so Focus, InsideHeight and
    ''' InsideWidth need a form to be present.
    ''' </summary>
    Private ReadOnly Property ImmediateParentForm() As Form
        Get
            Return Me.FindForm()
        End Get
    End Property

#End Region

#Region "IGenericAttributes"
    Public Property ID As Short Implements IGenericAttributes.ID
        Get
            Return m_ID
        End Get
        Set(value As Short)
            m_ID = value
        End Set
    End Property

    Public Property SysID As Short Implements IGenericAttributes.SysID
        Get
            Return m_SysID
        End Get
        Set(value As Short)
            m_SysID = value
        End Set
    End Property

    Public Property Attribute(name As String) As Object Implements IGenericAttributes.Attribute
        Get
            ' Attribute access by name is handled by WidgetSharedLibrary for this control.
            Return WidgetSharedLibrary.Attribute(Me, name)
        End Get
        Set(value As Object)
            WidgetSharedLibrary.Attribute(Me, name) = value
        End Set
    End Property

    Public ReadOnly Property AttributeType(name As String) As System.Type Implements IGenericAttributes.AttributeType
        Get
            Return WidgetSharedLibrary.AttributeType(Me, name)
        End Get
    End Property

    Public ReadOnly Property HasAttribute(name As String) As Boolean Implements IGenericAttributes.HasAttribute
        Get
            Return WidgetSharedLibrary.HasAttribute(Me, name)
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Always return True since the WidgetManagement procedures do the checking.
    ''' </summary>
    Public Shared ReadOnly Property CreatesWindow() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Function AddToParent(ByVal parent As Object) As Errors Implements IWidget.AddToParent
        ' No parent is attached through this call: the caller adds the bars to the parent itself.
        Return Errors.ERR_BPLUS_NOTIMPLEMENTED
    End Function

    ' Windows List Appearance Only
    Public ReadOnly Property PropertyNames() As String() Implements IGenericAttributes.PropertyNames
        Get
            ' The filter list itself is returned, not a copy.
            Return VisibleProperties
        End Get
    End Property

#Region "Public Attributes"

    Public Shared ReadOnly Property WidgetName() As String
        Get
            Return "BARS"
        End Get
    End Property

    ''' <summary>
    ''' Whitelist for the property list and PropertyNames. A new public property stays hidden until
    ''' its name is added here.
    ''' </summary>
    Private VisibleProperties() As String = {"AlarmRanges", "AlarmType", "Appearance", "AutoPosition", "AutoScale", _
            "BarBackground", "BarCount", "BarLabel", "BarSeparation", "BarWidth", "CurrentBar", "FirstBar", "HighLimit", _
            "HighPen", "LabelBackground", "LabelPen", "LabelWidth", "LimitsBackground", "LimitsLine", "LimitsPen", _
            "LimitsWidth", "Logarithmic", "LowLimit", "LowPen", "Maximum", "MiddlePen", "Minimum", "Orientation", "Origin", _
            "OriginPen", "ScrollIncrement", "Scrollable", "ShowLabels", "ShowLimits", "ShowValues", "Value", "Values", _
            "ValueBackground", "ValuePen", "ValueWidth", "Background", "Border", "Closeable", "Height", "HelpFile", _
            "HelpTopic", "InsideHeight", "InsideWidth", "Maximizable", "Minimizable", "Movable", "Resizable", _
            "StackingOrder", "SystemMenu", "SystemMenuCount", "SystemMenuEvent", "Title", "UserData", "Version", _
            "Visible", "Width", "X", "Y", "Location", "Size", "Name"}

    ''' <summary>
    ''' Keeps a descriptor only when its name is listed, it is browsable, and the same descriptor
    ''' has not already been added.
    ''' </summary>
    Private Function FilterProperties(ByVal pdc As PropertyDescriptorCollection) As PropertyDescriptorCollection
        Dim names As New List(Of String)
        For Each name As String In VisibleProperties
            names.Add(name)
        Next

        Dim pdcReturn As PropertyDescriptorCollection = New PropertyDescriptorCollection(New PropertyDescriptor() {})
        For Each pd As PropertyDescriptor In pdc
            If names.Contains(pd.Name) AndAlso pd.IsBrowsable AndAlso Not pdcReturn.Contains(pd) Then pdcReturn.Add(pd)
        Next
        Return pdcReturn
    End Function

#Region "ICustomTypeDescripter Implementation"
    Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
        ' Each of these methods passes True for noCustomTypeDesc. TypeDescriptor then reads the
        ' class metadata directly instead of calling back into this descriptor, which would
        ' recurse.
        Return TypeDescriptor.GetAttributes(Me, True)
    End Function

    Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
        Return TypeDescriptor.GetClassName(Me, True)
    End Function

    Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName
        Return TypeDescriptor.GetComponentName(Me, True)
    End Function

    Function GetConverter() As TypeConverter Implements ICustomTypeDescriptor.GetConverter
        Return TypeDescriptor.GetConverter(Me, True)
    End Function

    Function GetDefaultEvent() As EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent
        Return TypeDescriptor.GetDefaultEvent(Me, True)
    End Function

    Function GetDefaultProperty() As PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
        Return TypeDescriptor.GetDefaultProperty(Me, True)
    End Function

    Function GetEditor(ByVal editorBaseType As System.Type) As Object Implements ICustomTypeDescriptor.GetEditor
        Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function

    Function GetEvents(ByVal attributes() As System.Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, attributes, True)
    End Function

    Function GetEvents() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)
    End Function

    Function GetProperties(ByVal attributes() As System.Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        ' Both GetProperties overloads go through FilterProperties, so a list filtered by
        ' attributes is narrowed as well.
        Return FilterProperties(TypeDescriptor.GetProperties(Me, attributes, True))
    End Function

    Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        Return FilterProperties(TypeDescriptor.GetProperties(Me, True))
    End Function

    Function GetPropertyOwner(ByVal pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
        ' Every property descriptor is owned by this control itself.
        Return Me
    End Function

#End Region

#End Region

End Class
