' Implements an XY graph control that plots up to 100 traces of paired X and Y values against two
' axes. It offers four orientations, linear or logarithmic scales, tick bands, grid lines, trace
' labels, and up to two markers the user moves by mouse and keyboard. Most public properties act
' through a selection: axis properties read and write whichever XYGraphAxis CurrentAxis picks, and
' trace properties act on the trace CurrentTrace picks, or on every trace when it is 0.
' CreateRectangles computes the pixel layout on resize and on each layout-affecting change, and
' hands each axis its length; from that the axis derives pixels per unit, tick spacing, tick
' positions and label format. OnPaint converts tick values and trace points to pixels with
' GraphPointToScreenPoint and draws each band. The property grid sees only the names in
' VisibleProperties, through the ICustomTypeDescriptor members.
Option Explicit On

Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports WidgetControl

<Global.System.Drawing.ToolboxBitmap(GetType(WXYGraph), "XYGraph.ico")> <Global.System.ComponentModel.Designer(GetType(CustomControlDesigner))> _
Partial Public Class WXYGraph
    Implements ICustomTypeDescriptor, IWidget, IGenericAttributes, IDialogAttributes

#Region "IWidget implementation"
    ''' <summary>
    ''' Backing stores for the IWidget ID and SysID properties, which store and return them without
    ''' any range check.
    ''' </summary>
    Private m_ID As Short = 0
    Private m_SysID As Short = 0

    '****************************************************************
    ' Names of the properties shown in the property grid.
    '****************************************************************
    Private VisibleProperties() As String = _
            {"Appearance", "Background", "Border", _
            "Height", "HelpFile", "HelpTopic", "InsideHeight", "InsideWidth", _
            "StackingOrder", "UserData", "Version", "Width", "X", "Y", _
            "Maximizable", "Minimizable", "Movable", "Resizable", "SystemMenu", "SystemMenuCount", _
            "SystemMenuEvent", "Title", "Closeable", "CurrentAxis", "CurrentTrace", "GridPen", "Marker", "Marker1Trace", "Marker2Trace", "Marker1X", "Marker1Y", "Marker2X", "Marker2Y", "Orientation", "SharedX", _
            "ShowGrid", "TraceBackground", "TraceCount", "CompressX", "CompressY", "PointCapacity", "PointSymbol", _
            "TraceLabel", "TracePen", "TraceVisible", "ValidPoints", "XData", "YData", "AutoScale", "AutoTick", _
            "AxisLabel", "LogTicks", "Logarithmic", "MinorTicks", "NumberFormat", "Origin", "Pen", "Range", "ShowNumbering", "ShowTicks", _
            "TickOrigin", "TickSpacing", "Size", "Visible", "Location", "Name"}

    ''' <summary>
    ''' Backing fields for Border, HelpFile, HelpTopic and UserData; their properties store and
    ''' return these values as given, with no validation and no repaint.
    ''' </summary>
    Private m_border As Boolean = True
    Private m_helpFile As String = ""
    Private m_helpTopic As String = ""
    Private m_userData As String = ""

    ''' <summary>
    ''' Fixed text returned by the read-only Version property; there is no setter, so it cannot
    ''' change at run time.
    ''' </summary>
    Private Const m_Version As String = "10.0"

    ''' <summary>
    ''' Remembers the last value given to Visible. In design mode the getter answers from this
    ''' field, because the setter leaves the base control's visibility alone there.
    ''' </summary>
    Private m_Visible As Boolean = True

    '******************************************
    '* Define Integer properties
    '******************************************
    Property ID() As Short Implements IWidget.ID
        Get
            Return m_ID
        End Get
        Set(ByVal Value As Short)
            m_ID = Value
        End Set
    End Property

    Property SysID() As Short Implements IWidget.SysID
        Get
            Return m_SysID
        End Get
        Set(ByVal Value As Short)
            m_SysID = Value
        End Set
    End Property

    ''' <summary>
    ''' Name-keyed access to attributes, delegated to WidgetSharedLibrary with this control as the
    ''' target. RefreshProperties.All asks a property grid to reread every property after a set, so
    ''' a value changed through a name also shows under its own property.
    ''' </summary>
    <RefreshProperties(RefreshProperties.All), _
    CategoryAttribute("Widgets")> Property Attribute(ByVal name As String) As Object Implements IWidget.Attribute
        Get
            Return WidgetSharedLibrary.Attribute(Me, name)
        End Get
        Set(ByVal Value As Object)
            WidgetSharedLibrary.Attribute(Me, name) = Value
        End Set
    End Property

    ReadOnly Property AttributeType(ByVal name As String) As System.Type Implements IWidget.AttributeType
        Get
            Return WidgetSharedLibrary.AttributeType(Me, name)
        End Get
    End Property

    ReadOnly Property HasAttribute(ByVal name As String) As Boolean Implements IWidget.HasAttribute
        Get
            Return WidgetSharedLibrary.HasAttribute(Me, name)
        End Get
    End Property

    Shared ReadOnly Property CreatesWindow() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Always returns ERR_BPLUS_NOTIMPLEMENTED without touching parent, so attaching through
    ''' IWidget.AddToParent never takes effect for this control.
    ''' </summary>
    Function AddToParent(ByVal parent As Object) As WidgetControl.Errors Implements IWidget.AddToParent
        Return Errors.ERR_BPLUS_NOTIMPLEMENTED
    End Function

    ''' <summary>
    ''' Text passed to WidgetSharedLibrary.ShowContextHelp by the F1 key handler and by right clicks
    ''' on the control.
    ''' </summary>
    Shared ReadOnly Property WidgetName() As String
        Get
            Return "XY GRAPH"
        End Get
    End Property

#End Region 'IWidget Implementation

#Region "Customized Descriptor Section"
    ''' <summary>
    ''' Returns the VisibleProperties array itself, not a copy, so a caller that changes an element
    ''' also changes which property FilterProperties lets through to the grid.
    ''' </summary>
    ReadOnly Property PropertyNames() As String() Implements IWidget.PropertyNames
        Get
            Return VisibleProperties
        End Get
    End Property
    Private Function FilterProperties(ByVal pdc As PropertyDescriptorCollection) As PropertyDescriptorCollection
        '****************************************************************
        ' FilterProperties keeps only the browsable properties whose
        ' names are listed in VisibleProperties.
        '****************************************************************

        Dim sPropName As String
        ' Names are copied into a list only so Contains can be used. A public property missing
        ' from the array, such as Digits or MinimumScroll, never reaches the grid, although code
        ' can still set it.
        Dim sLstName As New Collections.Generic.List(Of String)
        Dim pd As PropertyDescriptor

        '****************************************************************
        ' VisibleProperties is an array of strings containing the names
        ' of the properties to be displayed.
        '****************************************************************
        For Each sPropName In VisibleProperties
            sLstName.Add(sPropName)
        Next

        ' The filtered collection starts empty and grows only with matches.
        Dim pdcFiltered As New PropertyDescriptorCollection(New PropertyDescriptor() {})
        For Each pd In pdc
            ' A descriptor passes only if its name is listed, it is browsable, and it is not
            ' already in the result. Listed names marked Browsable(False), such as Background,
            ' Name, SharedX, CompressX and CompressY, are therefore dropped; Size carries
            ' Browsable(True) so it can pass.
            If sLstName.Contains(pd.Name) AndAlso pd.IsBrowsable AndAlso Not pdcFiltered.Contains(pd) Then
                pdcFiltered.Add(pd)
            End If
        Next

        Return pdcFiltered
    End Function

    '****************************************************************
    ' The following routines just call into System.ComponentModel.TypeDescriptor
    ' for each of the interface functions.
    '****************************************************************
    Public Function GetAttributes() As System.ComponentModel.AttributeCollection Implements _
            System.ComponentModel.ICustomTypeDescriptor.GetAttributes
        ' Passing True for noCustomTypeDesc makes TypeDescriptor describe the component by
        ' reflection instead of calling back into this ICustomTypeDescriptor, which would
        ' otherwise re-enter these same methods.
        Return TypeDescriptor.GetAttributes(Me, True)
    End Function

    Public Function GetClassName() As String Implements _
            System.ComponentModel.ICustomTypeDescriptor.GetClassName
        Return TypeDescriptor.GetClassName(Me, True)
    End Function

    Public Function GetComponentName() As String Implements _
            System.ComponentModel.ICustomTypeDescriptor.GetComponentName
        Return TypeDescriptor.GetComponentName(Me, True)
    End Function

    Public Function GetConverter() As System.ComponentModel.TypeConverter Implements _
            System.ComponentModel.ICustomTypeDescriptor.GetConverter
        Return TypeDescriptor.GetConverter(Me, True)
    End Function

    Public Function GetDefaultEvent() As System.ComponentModel.EventDescriptor Implements _
            System.ComponentModel.ICustomTypeDescriptor.GetDefaultEvent
        Return TypeDescriptor.GetDefaultEvent(Me, True)
    End Function

    Public Function GetDefaultProperty() As System.ComponentModel.PropertyDescriptor Implements _
            System.ComponentModel.ICustomTypeDescriptor.GetDefaultProperty
        Return TypeDescriptor.GetDefaultProperty(Me, True)
    End Function

    Public Function GetEditor(ByVal editorBaseType As System.Type) As Object Implements _
            System.ComponentModel.ICustomTypeDescriptor.GetEditor
        Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function

    Public Function GetEvents(ByVal attributes() As System.Attribute) As System.ComponentModel.EventDescriptorCollection Implements _
            System.ComponentModel.ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, attributes, True)
    End Function

    Public Function GetEvents() As System.ComponentModel.EventDescriptorCollection Implements _
            System.ComponentModel.ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)
    End Function

    '****************************************************************
    ' GetProperties is extended to return only the visible properties.
    '****************************************************************
    Public Function GetProperties(ByVal attributes() As System.Attribute) As System.ComponentModel.PropertyDescriptorCollection Implements _
            System.ComponentModel.ICustomTypeDescriptor.GetProperties

        ' TypeDescriptor first applies the attribute filter the grid asks for, then
        ' FilterProperties narrows the result to the listed names.
        Return FilterProperties(TypeDescriptor.GetProperties(Me, attributes, True))

    End Function

    Public Function GetProperties() As System.ComponentModel.PropertyDescriptorCollection Implements _
            System.ComponentModel.ICustomTypeDescriptor.GetProperties

        Return FilterProperties(TypeDescriptor.GetProperties(Me, True))

    End Function

    Public Function GetPropertyOwner(ByVal pd As System.ComponentModel.PropertyDescriptor) As Object Implements _
            System.ComponentModel.ICustomTypeDescriptor.GetPropertyOwner
        ' Every descriptor returned above belongs to this control, so it is always the owner.
        Return Me
    End Function
#End Region

#Region "WidgetBase overrides"

    ''' <summary>
    ''' Hidden from the grid by Browsable(False) although listed. Setting it repaints the whole
    ''' control, because OnPaint fills the full client rectangle with this colour before anything
    ''' else.
    ''' </summary>
    <Browsable(False)> _
    Overloads Property Background() As Color Implements IDialogAttributes.Background
        Get
            Return BackColor
        End Get
        Set(ByVal Value As Color)
            BackColor = Value
            Invalidate()
        End Set
    End Property

    Property Border() As Boolean Implements IDialogAttributes.Border
        Get
            Return m_border
        End Get
        Set(ByVal Value As Boolean)
            m_border = Value
        End Set
    End Property

    Property Focus() As Boolean Implements IGenericAttributes.Focus
        Get
            Return Me.Focused
        End Get
        Set(ByVal Value As Boolean)
            ' Only a ContainedForm parent takes part in ApplicationFocus, which is set to the
            ' opposite of Value; other parents skip this step.
            Dim objContainedForm As ContainedForm = TryCast(ImmediateParentForm, ContainedForm)
            If objContainedForm IsNot Nothing Then
                objContainedForm.ApplicationFocus = Not Value
            End If

            ' False shows the parent form and gives this control keyboard focus; True hides the
            ' parent form and calls into WidgetManagement to move focus away. The getter reports
            ' only whether this control currently has focus.
            If Not Value Then
                ImmediateParentForm.Show()
                MyBase.Focus()
            Else
                ImmediateParentForm.Hide()
                WidgetManagement.BPW_FocusHTBasicWindow()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Height and Width are dialog-level sizes kept by WidgetSharedLibrary rather than
    ''' Control.Height; Size, the constructor and the grid all go through them.
    ''' </summary>
    Overloads Property Height() As Integer Implements IDialogAttributes.Height
        Get
            Return WidgetSharedLibrary.DialogHeight(Me)
        End Get
        Set(ByVal Value As Integer)
            WidgetSharedLibrary.DialogHeight(Me) = Value
        End Set
    End Property

    Property HelpFile() As String Implements IGenericAttributes.HelpFile
        Get
            Return m_helpFile
        End Get
        Set(ByVal Value As String)
            m_helpFile = Value
        End Set
    End Property

    Property HelpTopic() As String Implements IGenericAttributes.HelpTopic
        Get
            Return m_helpTopic
        End Get
        Set(ByVal Value As String)
            m_helpTopic = Value
        End Set
    End Property

    ''' <summary>
    ''' Client height of the control itself, except for a level-0 widget as WidgetSharedLibrary
    ''' judges it, where the parent form's client height is reported instead. InsideWidth follows
    ''' the same rule.
    ''' </summary>
    Overloads ReadOnly Property InsideHeight() As Integer Implements IGenericAttributes.InsideHeight
        Get
            Dim h As Integer = ClientSize.Height

            If WidgetSharedLibrary.IsLevel0Widget(Me) Then
                h = ImmediateParentForm.ClientSize.Height
            End If
            Return h
        End Get
    End Property

    Overloads ReadOnly Property InsideWidth() As Integer Implements IGenericAttributes.InsideWidth
        Get
            Dim w As Integer = ClientSize.Width

            If WidgetSharedLibrary.IsLevel0Widget(Me) Then
                w = ImmediateParentForm.ClientSize.Width
            End If
            Return w
        End Get
    End Property

    ''' <summary>
    ''' The setter discards its value, so this property always reads False.
    ''' </summary>
    Property RestoreScreen() As Boolean Implements IGenericAttributes.RestoreScreen
        Get
            'We do not want to repaint the entire screen  before refreshing this widget
            Return False
        End Get
        Set(value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' Position of this control in its parent's Controls collection, which WinForms uses as z-order
    ''' with index 0 on top. Without a parent the getter falls through and returns the Integer
    ''' default 0, and the setter does nothing.
    ''' </summary>
    Overloads Property StackingOrder() As Integer Implements IGenericAttributes.StackingOrder
        Get
            If Parent IsNot Nothing AndAlso Parent.Controls IsNot Nothing Then
                Return Parent.Controls.IndexOf(Me)
            End If
        End Get
        Set(ByVal Value As Integer)
            If Parent IsNot Nothing AndAlso Parent.Controls IsNot Nothing Then
                Parent.Controls.SetChildIndex(Me, Value)
            End If
        End Set
    End Property

    Overloads Property UserData() As String Implements IGenericAttributes.UserData
        Get
            Return m_userData
        End Get
        Set(ByVal Value As String)
            m_userData = Value
        End Set
    End Property

    ReadOnly Property Version() As String Implements IGenericAttributes.Version
        Get
            Return m_Version
        End Get
    End Property

    ''' <summary>
    ''' At design time only the field changes and the getter returns it; at run time the value is
    ''' applied through WidgetSharedLibrary.Visible and read back from the base control.
    ''' </summary>
    Overloads Property Visible() As Boolean Implements IGenericAttributes.Visible
        Get
            If DesignMode Then
                Return m_Visible
            Else
                Return MyBase.Visible
            End If
        End Get
        Set(ByVal Value As Boolean)
            m_Visible = Value
            If Not DesignMode Then
                WidgetSharedLibrary.Visible(Me) = Value
            End If
        End Set
    End Property

    Overloads Property Width() As Integer Implements IDialogAttributes.Width
        Get
            Return WidgetSharedLibrary.DialogWidth(Me)
        End Get
        Set(ByVal Value As Integer)
            WidgetSharedLibrary.DialogWidth(Me) = Value
        End Set
    End Property

    ''' <summary>
    ''' Shadows Control.Size so the grid edits the dialog-level Width and Height; Browsable(True)
    ''' lets it pass FilterProperties. Setting it assigns Width before Height, each through
    ''' WidgetSharedLibrary.
    ''' </summary>
    <Browsable(True)>
    Overloads Property Size() As Size
        Get
            Return New Size(Me.Width, Me.Height)
        End Get
        Set(value As Size)
            Me.Width = value.Width
            Me.Height = value.Height
        End Set
    End Property

    ''' <summary>
    ''' X and Y are dialog-level coordinates kept by WidgetSharedLibrary, not Control.Left and
    ''' Control.Top.
    ''' </summary>
    Overloads Property X() As Integer Implements IDialogAttributes.X
        Get
            Return WidgetSharedLibrary.DialogX(Me)
        End Get
        Set(ByVal Value As Integer)
            WidgetSharedLibrary.DialogX(Me) = Value
        End Set
    End Property

    Overloads Property Y() As Integer Implements IDialogAttributes.Y
        Get
            Return WidgetSharedLibrary.DialogY(Me)
        End Get
        Set(ByVal Value As Integer)
            WidgetSharedLibrary.DialogY(Me) = Value
        End Set
    End Property

#End Region

#Region "IDialogAttributes"
    ''' <summary>
    ''' The window-style properties in this region keep no state in this class; each reads and
    ''' writes through WidgetSharedLibrary with this control as the key.
    ''' </summary>
    Property Maximizable() As Boolean Implements IDialogAttributes.Maximizable
        Get
            Return WidgetSharedLibrary.Maximizable(Me)
        End Get
        Set(ByVal Value As Boolean)
            WidgetSharedLibrary.Maximizable(Me) = Value
        End Set
    End Property

    Property Minimizable() As Boolean Implements IDialogAttributes.Minimizable
        Get
            Return WidgetSharedLibrary.Minimizable(Me)
        End Get
        Set(ByVal Value As Boolean)
            WidgetSharedLibrary.Minimizable(Me) = Value
        End Set
    End Property

    Property Movable() As Boolean Implements IDialogAttributes.Movable
        Get
            Return WidgetSharedLibrary.Movable(Me)
        End Get
        Set(ByVal Value As Boolean)
            WidgetSharedLibrary.Movable(Me) = Value
        End Set
    End Property

    Property Resizable() As Boolean Implements IDialogAttributes.Resizable
        Get
            Return WidgetSharedLibrary.Resizable(Me)
        End Get
        Set(ByVal Value As Boolean)
            WidgetSharedLibrary.Resizable(Me) = Value
        End Set
    End Property

    Property SystemMenu() As String() Implements IDialogAttributes.SystemMenu
        Get
            Return WidgetSharedLibrary.SystemMenu(Me)
        End Get
        Set(ByVal Value() As String)
            WidgetSharedLibrary.SystemMenu(Me) = Value
        End Set
    End Property

    'Backwards compatibility with HTBasic 4, 5, 6 and 7.
    Property S_SYS_MENU() As String Implements IDialogAttributes.S_SYS_MENU
        Get
            ' Only the first menu entry is exposed; an empty menu reads as an empty string.
            Dim value As String = ""
            If Me.SystemMenu.Length <> 0 Then
                value = Me.SystemMenu(0)
            End If
            Return value
        End Get
        Set(ByVal Value As String)
            ' Replaces the whole menu with a one-entry array, so entries after the first are
            ' discarded.
            Dim smenu As New List(Of String)
            smenu.Add(Value)
            Me.SystemMenu = smenu.ToArray
        End Set
    End Property

    Property A_SYS_MENU() As String() Implements IDialogAttributes.A_SYS_MENU
        Get
            Return Me.SystemMenu
        End Get
        Set(ByVal Value() As String)
            Me.SystemMenu = Value
        End Set
    End Property

    ReadOnly Property SystemMenuCount() As Integer Implements IDialogAttributes.SystemMenuCount
        Get
            Return WidgetSharedLibrary.SystemMenuCount(Me)
        End Get
    End Property

    ReadOnly Property SystemMenuEvent() As Integer Implements IDialogAttributes.SystemMenuEvent
        Get
            Return WidgetSharedLibrary.SystemMenuEvent(Me)
        End Get
    End Property

    Overloads Property Title() As String Implements IDialogAttributes.Title
        Get
            Return WidgetSharedLibrary.DialogTitle(Me)
        End Get
        Set(ByVal Value As String)
            WidgetSharedLibrary.DialogTitle(Me) = Value
        End Set
    End Property
#End Region

#Region "private fields"


    ''' <summary>
    ''' Declared WithEvents so that a DigitsChanged from either axis reaches the DigitsChanged
    ''' handler below, which rebuilds the layout because wider numbers need a wider band.
    ''' </summary>
    Private WithEvents m_XAxis As New XYGraphAxis
    Private WithEvents m_YAxis As New XYGraphAxis
    ''' <summary>
    ''' m_LabelFont draws trace labels and, in Left and Right orientation, the axis titles.
    ''' m_NumberFont becomes the control Font, used for tick numbers, marker readouts, the Up and
    ''' Down axis titles, and FontHeight.
    ''' </summary>
    Private m_LabelFont As New Font("Consolas", 11, FontStyle.Regular)
    Private m_NumberFont As New Font("Consolas", 8, FontStyle.Regular)

    ''' <summary>
    ''' Custom selects diagonal gradient fills for the grid and the trace-label band; any other
    ''' value gives flat fills of TraceBackground.
    ''' </summary>
    Private m_appearance As WidgetControl.Appearance = WidgetControl.Appearance.Custom
    ''' <summary>
    ''' The axis that every property in the XYAxisProperties region reads and writes. Callers select
    ''' an axis through CurrentAxis first and then set AutoScale, Range, Origin and the rest; the
    ''' constructor leaves X selected.
    ''' </summary>
    Private m_currentAxis As XYGraphAxis = m_XAxis
    ''' <summary>
    ''' Traces in display order; index i holds trace number i + 1 for the 1-based CurrentTrace,
    ''' Marker1Trace and Marker2Trace. The initial capacity matches the four traces the constructor
    ''' creates.
    ''' </summary>
    Private m_traces As New Collections.Generic.List(Of XYGraphTrace)(4)
    ''' <summary>
    ''' Nothing means no trace is selected; then each per-trace setter applies its value to every
    ''' trace, and each getter returns a default such as 0 or Color.Empty.
    ''' </summary>
    Private m_currentTrace As XYGraphTrace
    Private m_GridPen As Color = Color.Black
    ''' <summary>
    ''' Marker mode; its numeric value also sets how many readout rows CreateRectangles reserves at
    ''' the bottom.
    ''' </summary>
    Private m_Marker As XYGraphGraphMarker = XYGraphGraphMarker.None
    ''' <summary>
    ''' 1-based numbers of the traces the two markers follow; they pick the pointer colour and the
    ''' trace that clicks and arrow keys snap to.
    ''' </summary>
    Private m_Marker1Trace As Integer = 1
    Private m_Marker2Trace As Integer = 1
    ''' <summary>
    ''' Marker positions in graph units, not pixels; GraphPointToScreenPoint converts them each time
    ''' the pointers are drawn.
    ''' </summary>
    Private m_Marker1X As Double
    Private m_Marker1Y As Double
    Private m_Marker2X As Double
    Private m_Marker2Y As Double
    Private m_Orientation As XYGraphOrientation = XYGraphOrientation.Up
    ''' <summary>
    ''' True for Up and Down, where X runs along the bottom. The Orientation setter keeps it in
    ''' step, and painting uses it to decide which axis feeds the horizontal tick lists.
    ''' </summary>
    Private m_horizontal As Boolean = True
    ''' <summary>
    ''' When True, every trace pairs its Y values with the X values stored on trace 1; see
    ''' XYGraphTrace.UpdatePoints.
    ''' </summary>
    Private m_SharedX As Boolean
    Private m_ShowGrid As XYGraphShowGrid = XYGraphShowGrid.None
    Private m_TraceBackground As Color = Color.White
    Private m_Pen As Color = Color.Black
    ''' <summary>
    ''' GDI objects built from m_Pen for ticks, numbers and readout text; the Pen setter disposes
    ''' and recreates both whenever the colour changes.
    ''' </summary>
    Private m_truePen As Pen = New Pen(Color.Black)
    Private m_trueBrush As SolidBrush = New SolidBrush(Color.Black)
    ''' <summary>
    ''' Stored by MinimumScroll after its 0 to 10000 range check.
    ''' </summary>
    Private m_minimumScroll As Integer = 5

    ' Pixel Rectangles
    Private m_fullRect As Rectangle
    ''' <summary>
    ''' All rectangles here are in client pixels. CreateRectangles rebuilds them on every resize and
    ''' on each property change that moves a band, and OnPaint uses them both to place drawing and
    ''' to skip bands the clip rectangle misses.
    ''' </summary>
    Private m_leftAxisRect As Rectangle
    Private m_bottomAxisRect As Rectangle
    Private m_topTickBarRect As Rectangle
    Private m_bottomTickBarRect As Rectangle
    Private m_leftTickBarRect As Rectangle
    Private m_leftLabelRect As Rectangle
    Private m_bottomLabelRect As Rectangle
    Private m_rightTickBarRect As Rectangle
    Private m_markerRect As Rectangle
    Private m_marker1Rect As Rectangle
    Private m_marker2Rect As Rectangle
    Private m_marker3Rect As Rectangle
    Private m_gridRect As Rectangle
    Private m_traceLabelRect As Rectangle
    Private m_bottomScrollRect As Rectangle
    Private m_rightScrollRect As Rectangle
    ''' <summary>
    ''' The grid together with its tick bands and number bands; changes of origin, range or tick
    ''' settings repaint only this area.
    ''' </summary>
    Private m_dataRect As Rectangle

    ' Properties
    Private m_traceLines As Integer
    ''' <summary>
    ''' m_traceLines and m_traceLabels are the label row count and the number of visible labelled
    ''' traces, both computed by CreateRectangles and read by DrawTraceLabels.
    ''' </summary>
    Private m_traceLabels As Integer
    ''' <summary>
    ''' One and a half font heights: the height of an axis title band and the base of each marker
    ''' readout row.
    ''' </summary>
    Private m_textBoxHeight As Integer
    ''' <summary>
    ''' Width of one character of the control font; number bands are Digits of these wide, and
    ''' marker pointers one wide.
    ''' </summary>
    Private m_fontWidth As Integer

    Private Const m_padding As Integer = 2
    ''' <summary>
    ''' Pixels reserved for a tick band on an edge when the axis whose ticks go there has ShowTicks
    ''' set.
    ''' </summary>
    Private Const m_tickHeight As Integer = 6

    ''' <summary>
    ''' Which readout row shows as pushed and which marker keyboard commands act on: 1 or 2 for a
    ''' marker, 3 for the delta or ratio row, 0 for none. It starts at 2.
    ''' </summary>
    Private m_selectedMarker As Integer = 2

    ''' <summary>
    ''' Event numbers logged with the marker names through RaiseHTBEvent.
    ''' </summary>
    Private Const Marker1MovedEvent As Integer = 0
    Private Const Marker2MovedEvent As Integer = 1
    Private Const ScrolledEvent As Integer = 2

#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()

        ' Mouse Behaviors
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)

        ' Number font
        Me.Font = m_NumberFont

        ' Double buffering
        Me.DoubleBuffered = True

        ' Calculate some sizes
        m_textBoxHeight = FontHeight * 1.5
        ' Both sizes are measured once, right after Font is set to the number font above. They are
        ' not recomputed if Font changes later, so the layout keeps these values.
        m_fontWidth = WidgetControl.CustomDrawing.FontWidth(Me, Me.Font)

        ' Update the perp axis for the tick height.
        UpdatePerpAxisTickHeight()
        ' TraceCount's setter creates the four default traces, so it must run before the loop and
        ' the m_traces(0) lookup below, which index into the list.
        TraceCount = 4
        ' Set the default traces
        m_currentAxis = m_YAxis
        ' NumberFormat acts on m_currentAxis, so the current axis is switched to Y and then to X
        ' to initialise both; X stays selected afterwards.
        Me.NumberFormat = XYGraphNumberFormat.Auto
        m_currentAxis = m_XAxis
        Me.NumberFormat = XYGraphNumberFormat.Auto

        For iTrace As Integer = 1 To Me.TraceCount
            ' Assigns each trace its pen from the configured logical pens GraphTrace1 to
            ' GraphTrace4, the same names TraceCount used when creating them.
            m_traces(iTrace - 1).TracePen = WidgetManagement.get_pen_color(WidgetControl.Configuration.LogicalPen("GraphTrace" & iTrace.ToString, 256))
        Next
        ' Trace 1 starts selected, so per-trace properties affect it alone until CurrentTrace is
        ' changed.
        m_currentTrace = m_traces(0)

        ' Default colors
        TraceBackground = SystemColors.ControlDark

        ' Minimum size
        Height = 300
        ' Default size, set through the dialog-level Width and Height properties, followed by the
        ' default title.
        Width = 400
        Title = "XYGraph"
    End Sub

    ''' <summary>
    ''' Only resets the title; traces, axes and markers keep their current state.
    ''' </summary>
    Public Sub Initialize() Implements IWidget.Initialize
        Title = "XYGraph"
    End Sub

#End Region

    ''' <summary>
    ''' Nearest containing Form, looked up through FindForm on every read.
    ''' </summary>
    Private ReadOnly Property ImmediateParentForm() As Form
        Get
            Return FindForm()
        End Get
    End Property

#Region "XYGraph Properties"
#Region "XYGraphPropeties"
    <Category("Appearance")> _
    Public Property Appearance As WidgetControl.Appearance
        Get
            Return m_appearance
        End Get
        Set(value As WidgetControl.Appearance)
            m_appearance = value
            Invalidate()
        End Set
    End Property


    <Browsable(True), _
     CategoryAttribute("WindowStyle")> _
     Overloads Property Closeable() As Boolean
        Get
            Return WidgetSharedLibrary.Closable(Me)
        End Get
        Set(ByVal Value As Boolean)
            WidgetSharedLibrary.Closable(Me) = Value
        End Set
    End Property

    ''' <summary>
    ''' Any value other than X selects the Y axis.
    ''' </summary>
    <Category("Behavior")> _
    Public Property CurrentAxis() As XYGraphAxisType
        Get
            If m_currentAxis Is m_XAxis Then
                Return XYGraphAxisType.X
            Else
                Return XYGraphAxisType.Y
            End If
        End Get
        Set(value As XYGraphAxisType)
            If value = XYGraphAxisType.X Then
                m_currentAxis = m_XAxis
            Else
                m_currentAxis = m_YAxis
            End If
        End Set
    End Property

    <Category("Behavior")> _
    Public Property CurrentTrace() As Integer
        Get
            ' Trace numbers are 1-based here; 0 means no trace is selected.
            If m_traces.Count = 0 Then Return 0
            If m_currentTrace Is Nothing Then
                Return 0
            Else
                Return m_traces.IndexOf(m_currentTrace) + 1
            End If
        End Get
        Set(value As Integer)
            ' Accepts 0 to TraceCount. Zero deselects, after which per-trace setters such as
            ' TracePen or XData apply to every trace; any other value selects that trace.
            If (value < 0 Or value > m_traces.Count) Then
                WidgetManagement.Report_Error(Errors.VALUE_OUT_OF_RANGE)
            Else
                If value = 0 Then
                    m_currentTrace = Nothing
                ElseIf m_traces.Count >= value Then
                    m_currentTrace = m_traces(value - 1)
                End If
            End If
        End Set
    End Property

    <Category("Appearance"), _
    TypeConverterAttribute(GetType(WidgetControl.ColorNameTypeConverter)), _
   Editor(GetType(WidgetControl.PhysicalPenColorUITypeEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property GridPen() As System.Drawing.Color
        Get
            Return m_GridPen
        End Get
        Set(ByVal value As System.Drawing.Color)
            m_GridPen = value
            ' Only the grid area is repainted, since grid lines are the only thing drawn in this
            ' colour.
            Invalidate(m_gridRect)
        End Set
    End Property

    <Category("Behavior")> _
    Public Property Marker() As XYGraphGraphMarker
        Get
            Return m_Marker
        End Get
        Set(value As XYGraphGraphMarker)
            m_Marker = value
            ' The marker mode decides how many readout rows sit under the grid, so the whole
            ' layout is rebuilt.
            CreateRectangles()
        End Set
    End Property

    <Category("Data")> _
    Public Property Marker1Trace() As Integer
        Get
            Return m_Marker1Trace
        End Get
        Set(value As Integer)
            ' Trace numbers are 1-based; unlike CurrentTrace, 0 is not accepted because a marker
            ' always follows a trace.
            If value < 1 Or value > m_traces.Count Then
                WidgetManagement.Report_Error(Errors.VALUE_OUT_OF_RANGE)
            Else
                m_Marker1Trace = value
                ' Repaints the grid, where the pointer takes the trace's colour, and the readout,
                ' which shows the trace number.
                Invalidate(System.Drawing.Rectangle.Union(m_gridRect, m_markerRect))
            End If
        End Set
    End Property

    <Category("Data")> _
    Public Property Marker2Trace() As Integer
        Get
            Return m_Marker2Trace
        End Get
        Set(value As Integer)
            If value < 1 Or value > m_traces.Count Then
                WidgetManagement.Report_Error(Errors.VALUE_OUT_OF_RANGE)
            Else
                m_Marker2Trace = value
                Invalidate(System.Drawing.Rectangle.Union(m_gridRect, m_markerRect))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting a marker position from code can place it anywhere, not only on a trace point, and
    ''' logs no MARKER1 MOVED event; only keyboard and mouse moves log one.
    ''' </summary>
    <Category("Data")> _
    Public Property Marker1X() As Double
        Get
            Return m_Marker1X
        End Get
        Set(value As Double)
            m_Marker1X = value
            Invalidate(System.Drawing.Rectangle.Union(m_gridRect, m_markerRect))
        End Set
    End Property
    ''' <summary>
    ''' Integer and real aliases of Marker1X and Marker1Y. CInt rounds half to even, so 2.5 reads as
    ''' 2 and 3.5 as 4. The setters route through Marker1X or Marker1Y, so the repaint still
    ''' happens.
    ''' </summary>
    <Browsable(False)> _
    Public Property MARKER1IX() As Integer
        Get
            Return CInt(m_Marker1X)
        End Get
        Set(value As Integer)
            Me.Marker1X = value
        End Set
    End Property

    <Browsable(False)> _
    Public Property MARKER1RX() As Double
        Get
            Return m_Marker1X
        End Get
        Set(value As Double)
            Me.Marker1X = value
        End Set
    End Property

    <Category("Data")> _
    Public Property Marker1Y() As Double
        Get
            Return m_Marker1Y
        End Get
        Set(value As Double)
            m_Marker1Y = value
            Invalidate(System.Drawing.Rectangle.Union(m_gridRect, m_markerRect))
        End Set
    End Property

    <Browsable(False)> _
    Public Property MARKER1IY() As Integer
        Get
            Return CInt(m_Marker1Y)
        End Get
        Set(value As Integer)
            Me.Marker1Y = value
        End Set
    End Property

    <Browsable(False)> _
    Public Property MARKER1RY() As Double
        Get
            Return m_Marker1Y
        End Get
        Set(value As Double)
            Me.Marker1Y = value
        End Set
    End Property

    <Category("Data")> _
    Public Property Marker2X() As Double
        Get
            Return m_Marker2X
        End Get
        Set(value As Double)
            m_Marker2X = value
            Invalidate(System.Drawing.Rectangle.Union(m_gridRect, m_markerRect))
        End Set
    End Property

    <Browsable(False)> _
    Public Property MARKER2IX() As Integer
        Get
            Return CInt(m_Marker2X)
        End Get
        Set(value As Integer)
            Me.Marker2X = value
        End Set
    End Property

    <Browsable(False)> _
    Public Property MARKER2RX() As Double
        Get
            Return m_Marker2X
        End Get
        Set(value As Double)
            Me.Marker2X = value
        End Set
    End Property

    <Category("Data")> _
    Public Property Marker2Y() As Double
        Get
            Return m_Marker2Y
        End Get
        Set(value As Double)
            m_Marker2Y = value
            Invalidate(System.Drawing.Rectangle.Union(m_gridRect, m_markerRect))
        End Set
    End Property

    Public Property MARKER2IY() As Integer
        Get
            Return CInt(m_Marker2Y)
        End Get
        Set(value As Integer)
            Marker2Y = value
        End Set
    End Property

    Public Property MARKER2RY() As Double
        Get
            Return m_Marker2Y
        End Get
        Set(value As Double)
            Me.Marker2Y = value
        End Set
    End Property


    <Category("Appearance")> _
    Public Property Orientation() As XYGraphOrientation
        Get
            Return m_Orientation
        End Get
        Set(value As XYGraphOrientation)
            m_Orientation = value
            ' Up and Down put X along the bottom; Left and Right put Y there instead.
            If (value = XYGraphOrientation.Up Or value = XYGraphOrientation.Down) Then
                m_horizontal = True
            Else
                m_horizontal = False
            End If
            ' Which axis is horizontal decides the band sizes, so the layout is rebuilt.
            CreateRectangles()
        End Set
    End Property

    ''' <summary>
    ''' Only stored here; it takes effect when a trace next rebuilds its points, that is, on the
    ''' next XData or YData assignment.
    ''' </summary>
    <Browsable(False), _
        Category("Behavior")> _
    Public Property SharedX() As Boolean
        Get
            Return m_SharedX
        End Get
        Set(value As Boolean)
            m_SharedX = value
        End Set
    End Property

    <Category("Appearance")> _
    Public Property ShowGrid() As XYGraphShowGrid
        Get
            Return m_ShowGrid
        End Get
        Set(value As XYGraphShowGrid)
            m_ShowGrid = value
            Invalidate(m_gridRect)
        End Set
    End Property


    <Category("Appearance"), _
        TypeConverterAttribute(GetType(WidgetControl.ColorNameTypeConverter)), _
        Editor(GetType(WidgetControl.PhysicalPenColorUITypeEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property TraceBackground() As System.Drawing.Color
        Get
            Return m_TraceBackground
        End Get
        Set(ByVal value As System.Drawing.Color)
            m_TraceBackground = value
            ' Repaints the whole control because this colour fills the grid, the trace-label band
            ' and the marker buttons.
            Invalidate()
        End Set
    End Property

    <Category("Data")> _
    Public Property TraceCount() As Integer
        Get
            Return m_traces.Count
        End Get
        Set(value As Integer)
            ' Accepts 1 to 100 traces; the list is rebuilt so that existing traces keep their data
            ' and settings.
            If (value < 1 Or value > 100) Then
                WidgetManagement.Report_Error(Errors.VALUE_OUT_OF_RANGE)
            Else
                Dim newList As New Collections.Generic.List(Of XYGraphTrace)

                ' Add items to the new traces
                For i As Integer = 0 To value - 1
                    ' Indices past the old count get a new trace; earlier ones reuse the existing
                    ' object.
                    If m_traces.Count - 1 < i Then
                        ' New trace
                        newList.Add(New XYGraphTrace(Me))
                        ' Pens cycle through the logical pens GraphTrace1 to GraphTrace8; the
                        ' ninth trace (i = 8) uses GraphTrace1 again.
                        newList(i).TracePen = WidgetManagement.get_pen_color(WidgetControl.Configuration.LogicalPen("GraphTrace" & (i Mod 8 + 1).ToString, 256))

                        ' Set the point symbol
                        If i >= 8 Then
                            ' From the ninth trace on, a point symbol tells apart traces that
                            ' share a pen colour: i from 8 to 15 gets symbol 2, 16 to 23 symbol 3,
                            ' up to symbol 13 for the hundredth trace.
                            newList(i).PointSymbol = Convert.ToInt32(Math.Floor(i / 8)) + 1
                        End If
                    Else
                        newList.Add(m_traces(i)) ' Use the traces we already have created
                    End If
                Next

                ' Dispose the garbage traces
                For Each t As XYGraphTrace In m_traces
                    ' Traces beyond the new count release their pen and brush; the rebuilt list
                    ' keeps none of them.
                    If Not newList.Contains(t) Then t.Dispose()
                Next

                'Set the current traces to the newly listed ones.
                m_traces.Clear()
                m_traces.AddRange(newList)
                ' A current trace or marker trace that was removed moves to the last trace left.
                If m_currentTrace IsNot Nothing AndAlso Not m_traces.Contains(m_currentTrace) Then m_currentTrace = m_traces(value - 1)
                m_Marker1Trace = Math.Min(m_Marker1Trace, value)
                m_Marker2Trace = Math.Min(m_Marker2Trace, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Always reads False and ignores writes; Browsable(False) keeps it off the grid although it is
    ''' listed. CompressY and BigNumbering behave the same way.
    ''' </summary>
    <Browsable(False), _
    Category("Behavior")> _
    Public Property CompressX() As Boolean
        Get
            Return False
        End Get
        Set(value As Boolean)
            'Do nothing
        End Set
    End Property

    <Browsable(False), _
    Category("Behavior")> _
    Public Property CompressY() As Boolean
        Get
            Return False
        End Get
        Set(ByVal Value As Boolean)
            'Do nothing
        End Set
    End Property

    <Category("Data")> _
    Public Property PointCapacity() As Long
        Get
            If m_currentTrace IsNot Nothing Then
                Return m_currentTrace.PointCapacity
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Long)
            ' Accepts 0 to 1000000; with no current trace every trace gets the value. A trace uses
            ' it only as the starting capacity of the index list GetVisiblePoints builds.
            If (Value < 0 Or Value > 1000000) Then
                WidgetManagement.Report_Error(Errors.VALUE_OUT_OF_RANGE)
            Else
                If m_currentTrace IsNot Nothing Then
                    m_currentTrace.PointCapacity = Value
                Else
                    For Each trace As XYGraphTrace In m_traces
                        trace.PointCapacity = Value
                    Next
                End If
            End If
        End Set
    End Property

    <Category("Data")> _
    Public Property PointSymbol() As Integer
        Get
            If m_currentTrace IsNot Nothing Then
                Return m_currentTrace.PointSymbol
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Integer)
            ' Same -15 to 15 range XYGraphTrace accepts. The sign decides lines: 0 and positive
            ' values draw connecting lines, negative values draw none. The absolute value picks a
            ' symbol image, and 0 draws lines only. So 3 draws lines and symbol 3, while -3 draws
            ' symbol 3 alone.
            If Value < -15 Or Value > 15 Then
                WidgetManagement.Report_Error(Errors.VALUE_OUT_OF_RANGE)
            Else
                If m_currentTrace IsNot Nothing Then
                    m_currentTrace.PointSymbol = Value
                Else
                    For Each trace As XYGraphTrace In m_traces
                        trace.PointSymbol = Value
                    Next
                End If
                Invalidate()
            End If
        End Set
    End Property

    <Category("Data")> _
    Public Property TraceLabel() As String
        Get
            If m_currentTrace IsNot Nothing Then
                Return m_currentTrace.TraceLabel
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal Value As String)
            If m_currentTrace IsNot Nothing Then
                m_currentTrace.TraceLabel = Value
            Else
                For Each trace As XYGraphTrace In m_traces
                    trace.TraceLabel = Value
                Next
            End If
            ' A label changes how many label rows are needed above the grid, so the layout is
            ' rebuilt.
            CreateRectangles()
        End Set
    End Property

    <Category("Appearance"), _
     Editor(GetType(WidgetControl.PhysicalPenColorUITypeEditor), GetType(System.Drawing.Design.UITypeEditor)), _
    TypeConverterAttribute(GetType(ColorNameTypeConverter))> _
    Public Property TracePen() As System.Drawing.Color
        Get
            If m_currentTrace IsNot Nothing Then
                Return m_currentTrace.TracePen
            Else
                Return Color.Empty
            End If
        End Get
        Set(ByVal Value As System.Drawing.Color)
            If m_currentTrace IsNot Nothing Then
                m_currentTrace.TracePen = Value
            Else
                For Each trace As XYGraphTrace In m_traces
                    trace.TracePen = Value
                Next
            End If
            Invalidate()
        End Set
    End Property

    <Category("Appearance")> _
    Public Property TraceVisible() As Boolean
        Get
            Return (m_currentTrace IsNot Nothing AndAlso m_currentTrace.TraceVisible)
        End Get
        Set(ByVal Value As Boolean)
            If m_currentTrace IsNot Nothing Then
                m_currentTrace.TraceVisible = Value
            Else
                For Each trace As XYGraphTrace In m_traces
                    trace.TraceVisible = Value
                Next
            End If
            ' Hidden traces also lose their label, which can change the label rows, so the layout
            ' is rebuilt.
            CreateRectangles()
        End Set
    End Property

    <Category("Data")> _
    Public Property ValidPoints() As Integer
        Get
            If m_currentTrace IsNot Nothing Then
                Return m_currentTrace.ValidPoints
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Integer)
            ' The upper bound is the current trace's point count, as a trace keeps only its first
            ' N points. With no trace selected that reads 0, so only 0 is accepted.
            If (Value < 0 Or Value > ValidPoints) Then
                WidgetManagement.Report_Error(Errors.VALUE_OUT_OF_RANGE)
            Else
                If m_currentTrace IsNot Nothing Then
                    m_currentTrace.ValidPoints = Value
                Else
                    For Each trace As XYGraphTrace In m_traces
                        trace.ValidPoints = Value
                    Next
                End If
                Invalidate()
            End If
        End Set
    End Property

#End Region

#Region "XYAxisProperties"
    ''' <summary>
    ''' Only flags the current axis; its origin and range grow when XData or YData is next assigned,
    ''' not immediately.
    ''' </summary>
    <Category("Behavior")> _
    Public Property AutoScale() As Boolean
        Get
            Return m_currentAxis.AutoScale
        End Get
        Set(ByVal Value As Boolean)
            m_currentAxis.AutoScale = Value
            Invalidate()
        End Set
    End Property

    <Category("Behavior")> _
    Public Property AutoTick() As Boolean
        Get
            Return m_currentAxis.AutoTick
        End Get
        Set(ByVal Value As Boolean)
            m_currentAxis.AutoTick = Value
            Invalidate()
        End Set
    End Property

    <Category("Data")> _
    Public Property AxisLabel() As String
        Get
            Return m_currentAxis.AxisLabel
        End Get
        Set(ByVal Value As String)
            m_currentAxis.AxisLabel = Value
            ' A non-empty title takes a band of m_textBoxHeight beside or under the grid, so the
            ' layout is rebuilt.
            CreateRectangles()
        End Set
    End Property

    <Category("Data")> _
    Public Property Digits() As Integer
        Get
            Return m_currentAxis.Digits
        End Get
        Set(ByVal Value As Integer)
            ' Accepts 1 to 18, but XYGraphAxis.Digits ignores values below 3. Digits is also
            ' recalculated each time the axis re-chooses its number format after an origin or
            ' range change, which can replace a value set here.
            If (Value < 1 Or Value > 18) Then
                WidgetManagement.Report_Error(Errors.VALUE_OUT_OF_RANGE)
            Else
                m_currentAxis.Digits = Value
                CreateRectangles()
            End If
        End Set
    End Property

    <Category("Behavior")> _
    Public Property LogTicks() As Short
        Get
            Return m_currentAxis.LogTicks
        End Get
        Set(ByVal Value As Short)
            ' Selects one of the log tick patterns in GetMajorLogTicks and GetMinorLogTicks. The
            ' axis keeps it in a plain field, so the pattern is used when UpdateTicks next
            ' rebuilds the tick lists.
            If (Value < 1 Or Value > 5) Then
                WidgetManagement.Report_Error(Errors.VALUE_OUT_OF_RANGE)
            Else
                m_currentAxis.LogTicks = Value
                Invalidate()
            End If
        End Set
    End Property

    <Category("Behavior")> _
    Public Property Logarithmic() As Boolean
        Get
            Return m_currentAxis.Logarithmic
        End Get
        Set(ByVal Value As Boolean)
            m_currentAxis.Logarithmic = Value
            ' A logarithmic axis cannot place values at or below zero, so both markers'
            ' coordinates on that axis move to 1 when needed; the axis itself does the same for
            ' its origin.
            If m_currentAxis Is m_XAxis Then
                If m_Marker1X <= 0 Then
                    m_Marker1X = 1
                End If
                If m_Marker2X <= 0 Then
                    m_Marker2X = 1
                End If
            ElseIf m_currentAxis Is m_YAxis Then
                If m_Marker1Y <= 0 Then
                    m_Marker1Y = 1
                End If
                If m_Marker2Y <= 0 Then
                    m_Marker2Y = 1
                End If
            End If
            Invalidate()
        End Set
    End Property

    <Category("Data")> _
    Public Property MinorTicks() As Short
        Get
            Return m_currentAxis.MinorTicks
        End Get
        Set(ByVal Value As Short)
            ' Number of minor ticks between two major ticks, 0 to 100.
            If (Value < 0 Or Value > 100) Then
                WidgetManagement.Report_Error(Errors.VALUE_OUT_OF_RANGE)
            Else
                m_currentAxis.MinorTicks = Value
                Invalidate()
            End If
        End Set
    End Property

    <Category("Appearance")> _
    Public Property NumberFormat() As XYGraphNumberFormat
        Get
            Return m_currentAxis.NumberFormat
        End Get
        Set(ByVal Value As XYGraphNumberFormat)
            m_currentAxis.NumberFormat = Value
            ' ChosenFormat is what tick labels actually use. It copies the request, and for Auto,
            ' UpdateChosenFormat replaces it with the best-fitting concrete format and updates
            ' Digits.
            m_currentAxis.ChosenFormat = m_currentAxis.NumberFormat
            If m_currentAxis.NumberFormat = XYGraphNumberFormat.Auto Then m_currentAxis.UpdateChosenFormat()
            Invalidate()
        End Set
    End Property

    <Category("Data")> _
    Public Property Origin() As Double
        Get
            Return m_currentAxis.Origin
        End Get
        Set(ByVal Value As Double)
            ' Logarithmic reads the current axis, the same one this origin goes to; a log axis
            ' needs a positive origin.
            If Logarithmic AndAlso Value <= 0 Then
                WidgetManagement.Report_Error(Errors.INVALID_GRAPH_ORIGIN)
                Exit Property
            End If
            m_currentAxis.Origin = Value
            ' Only the data area, the grid plus its tick and number bands, is repainted.
            Invalidate(m_dataRect)
        End Set
    End Property

    <Category("Appearance"), _
    TypeConverterAttribute(GetType(ColorNameTypeConverter)), _
            Editor(GetType(WidgetControl.PhysicalPenColorUITypeEditor), GetType(System.Drawing.Design.UITypeEditor))> _
     Public Property Pen() As System.Drawing.Color
        Get
            Return m_Pen
        End Get
        Set(ByVal Value As System.Drawing.Color)
            ' The old pen and brush are disposed before new ones replace them, freeing their GDI
            ' handles.
            If m_truePen IsNot Nothing Then
                m_truePen.Dispose()
            End If
            If m_trueBrush IsNot Nothing Then
                m_trueBrush.Dispose()
            End If
            m_truePen = New Pen(Value)
            m_trueBrush = New SolidBrush(Value)
            m_Pen = Value
            Invalidate()
        End Set
    End Property

    <Category("Data")> _
    Public Property Range() As Double
        Get
            Return m_currentAxis.Range
        End Get
        Set(ByVal Value As Double)
            ' Zero would make UpdateRatio divide by zero; negative values are accepted.
            If Value = 0 Then
                WidgetManagement.Report_Error(Errors.VALUE_OUT_OF_RANGE)
            Else
                m_currentAxis.Range = Value
                Invalidate(m_dataRect)
            End If
        End Set
    End Property

    <Category("Appearance")> _
    Public Property ShowNumbering() As Boolean
        Get
            Return m_currentAxis.ShowNumbering
        End Get
        Set(ByVal Value As Boolean)
            m_currentAxis.ShowNumbering = Value
            ' Numbers take a band as wide as Digits characters, so the layout is rebuilt.
            CreateRectangles()
        End Set
    End Property

    <Category("Appearance")> _
    Public Property ShowTicks() As Boolean
        Get
            Return m_currentAxis.ShowTicks
        End Get
        Set(ByVal Value As Boolean)
            m_currentAxis.ShowTicks = Value
            ' Ticks on this axis occupy bands whose size is stored as the other axis's TickHeight,
            ' so that value is updated before CreateRectangles sizes the bands.
            UpdatePerpAxisTickHeight()
            CreateRectangles()
        End Set
    End Property

    ''' <summary>
    ''' Offset the major ticks are aligned to; the axis ignores it while logarithmic.
    ''' </summary>
    <Category("Data")> _
    Public Property TickOrigin() As Double
        Get
            Return m_currentAxis.TickOrigin
        End Get
        Set(ByVal Value As Double)
            m_currentAxis.TickOrigin = Value
            Invalidate(m_dataRect)
        End Set
    End Property

    <Category("Data")> _
    Public Property TickSpacing() As Double
        Get
            Return m_currentAxis.TickSpacing
        End Get
        Set(ByVal Value As Double)
            ' UpdateDecimalPlaces scales the spacing up to 1, so 0 or less is rejected.
            If Value <= 0 Then
                WidgetManagement.Report_Error(Errors.VALUE_OUT_OF_RANGE)
            Else
                m_currentAxis.TickSpacing = Value
                Invalidate(m_dataRect)
            End If
        End Set
    End Property

#End Region

#Region "XYGraphSpecificProperties"


    <Browsable(False)> _
    Public Property BigNumbering() As Boolean
        Get
            Return False
        End Get
        Set(value As Boolean)
            'Do Nothing
        End Set
    End Property


    <Category("Behavior")> _
    Public Property MinimumScroll() As Integer
        Get
            Return m_minimumScroll
        End Get
        Set(value As Integer)
            If value < 0 Or value > 10000 Then
                WidgetManagement.Report_Error(Errors.VALUE_OUT_OF_RANGE)
            Else
                m_minimumScroll = value
            End If
        End Set
    End Property

    '
    ' When an x coordinate is added to the graph, we need to check
    ' if the x axis is autoscaled.
    Public Property XData() As Single()
        Get
            If m_currentTrace IsNot Nothing Then
                Return m_currentTrace.XData
            End If
            Return Nothing
        End Get
        Set(ByVal Value As Single())
            ' With SharedX, the array goes to trace 1 whatever trace is current, since every trace
            ' reads its X values from trace 1. Other traces pick up the new values only when their
            ' own Y data is next assigned.
            If m_SharedX Then
                m_traces(0).XData = Value
            Else
                If m_currentTrace IsNot Nothing Then
                    m_currentTrace.XData = Value
                Else
                    For Each trace As XYGraphTrace In m_traces
                        trace.XData = Value
                    Next
                End If
            End If
            ' Autoscale only ever widens the axis. The first autoscaled array sets the origin to
            ' its first value and the range to one tick spacing. Each later value above origin +
            ' range widens the range, and each value below the origin widens it and moves the
            ' origin down. Example, linear axis, spacing 1, data 5, 8, 2: span 5..6, then 5..8,
            ' then 2..8.
            If m_XAxis.AutoScale AndAlso Value.Length > 0 Then
                'Figure out the range of values
                If Not m_XAxis.AutoScaleInitialized Then
                    m_XAxis.AutoScaleInitialized = True
                    m_XAxis.Origin = Value(0)
                    m_XAxis.Range = m_XAxis.TickSpacing
                End If
                For Each newXValue As Double In Value
                    If newXValue > (m_XAxis.Origin + m_XAxis.Range) Then
                        m_XAxis.WidenRange(newXValue - (m_XAxis.Origin + m_XAxis.Range))
                    ElseIf newXValue < m_XAxis.Origin Then
                        m_XAxis.WidenRange(m_XAxis.Origin - newXValue)
                        m_XAxis.Origin = newXValue
                    End If
                Next
                If m_XAxis.NumberFormat = XYGraphNumberFormat.Auto Then m_XAxis.UpdateChosenFormat()
            End If
        End Set
    End Property

    Public Property RXDATA() As Single()
        Get
            Return Me.XData
        End Get
        Set(ByVal Value As Single())
            Me.XData = Value
        End Set
    End Property

    Public Property IXDATA() As System.Int32()
        Get
            Dim dataList As New Collections.Generic.List(Of Integer)

            For Each Item As Single In XData
                ' Single to Integer conversion rounds to the nearest integer, half to even, so 2.5
                ' becomes 2 and 3.5 becomes 4.
                dataList.Add(Item)
            Next
            Return dataList.ToArray
        End Get
        Set(value As System.Int32())
            ' Integers are widened to Single, which holds whole numbers exactly only up to 2^24 in
            ' magnitude.
            Dim temp(value.Length - 1) As Single
            For i As Integer = 0 To value.Length - 1
                temp(i) = value(i)
            Next
            XData = temp
        End Set
    End Property

    '
    ' When a y coordinate is added to the graph, we need to check
    ' if the y axis is autoscaled.
    Public Property YData() As Single()
        Get
            If m_currentTrace IsNot Nothing Then
                Return m_currentTrace.YData
            End If
            Return Nothing
        End Get
        Set(ByVal Value As Single())
            ' Y data has no SharedX branch: it always goes to the current trace, or to every trace
            ' when none is selected.
            If m_currentTrace IsNot Nothing Then
                m_currentTrace.YData = Value
            Else
                For Each trace As XYGraphTrace In m_traces
                    trace.YData = Value
                Next
            End If
            ' Same autoscale procedure as XData, applied to the Y axis.
            If m_YAxis.AutoScale AndAlso Value.Length > 0 Then
                'Figure out the range of values
                If Not m_YAxis.AutoScaleInitialized Then
                    m_YAxis.AutoScaleInitialized = True
                    m_YAxis.Origin = Value(0)
                    m_YAxis.Range = m_YAxis.TickSpacing
                End If
                For Each newYValue As Double In Value
                    If newYValue > (m_YAxis.Origin + m_YAxis.Range) Then
                        m_YAxis.WidenRange(newYValue - (m_YAxis.Origin + m_YAxis.Range))
                    ElseIf newYValue < m_YAxis.Origin Then
                        m_YAxis.WidenRange(m_YAxis.Origin - newYValue)
                        m_YAxis.Origin = newYValue
                    End If
                Next
                If m_YAxis.NumberFormat = XYGraphNumberFormat.Auto Then m_YAxis.UpdateChosenFormat()
            End If
        End Set
    End Property

    Public Property RYDATA() As Single()
        Get
            Return Me.YData
        End Get
        Set(ByVal Value As Single())
            Me.YData = Value
        End Set
    End Property

    Public Property IYDATA() As System.Int32()
        Get
            Dim dataList As New Collections.Generic.List(Of Integer)
            For Each Item As Single In YData
                dataList.Add(Item)
            Next
            Return dataList.ToArray
        End Get
        Set(value As System.Int32())
            Dim temp(value.Length - 1) As Single
            For i As Integer = 0 To value.Length - 1
                temp(i) = value(i)
            Next
            YData = temp
        End Set
    End Property

#End Region
#End Region

    '
    ' Invalidates the data area of the image, which is
    ' useful when moving the graph origin.
    Friend Sub InvalidateGrid()
        ' Called by XYGraphTrace.UpdatePoints each time a trace rebuilds its point list.
        Invalidate(m_dataRect)
    End Sub

    ''' <summary>
    ''' The keyboard handler uses these Internal setters; each stores one coordinate and logs a
    ''' MARKER MOVED event. X and Y are set separately, so one keyboard move logs the event twice.
    ''' They do not repaint.
    ''' </summary>
    Private WriteOnly Property InternalMarker1X() As Double
        Set(value As Double)
            m_Marker1X = value
            RaiseHTBEvent(Marker1MovedEvent, "MARKER1 MOVED")
        End Set
    End Property

    Private WriteOnly Property InternalMarker1Y() As Double
        Set(value As Double)
            m_Marker1Y = value
            RaiseHTBEvent(Marker1MovedEvent, "MARKER1 MOVED")
        End Set
    End Property

    Private WriteOnly Property InternalMarker2X() As Double
        Set(value As Double)
            m_Marker2X = value
            RaiseHTBEvent(Marker2MovedEvent, "MARKER2 MOVED")
        End Set
    End Property

    Private WriteOnly Property InternalMarker2Y() As Double
        Set(value As Double)
            m_Marker2Y = value
            RaiseHTBEvent(Marker2MovedEvent, "MARKER2 MOVED")
        End Set
    End Property

#Region "Private Methods"
    Private Sub UpdatePerpAxisTickHeight()
        '
        ' If we're not drawing ticks on the axis, don't reserve any space in the image
        ' for them.  If we are going to draw ticks, then reserve a chunk of space.
        If m_XAxis.ShowTicks Then
            m_YAxis.TickHeight = m_tickHeight
        Else
            m_YAxis.TickHeight = 0
        End If
        ' The assignments cross over to match CreateRectangles. The horizontal axis's TickHeight
        ' is the width of the left and right bands, where the vertical axis's ticks go, and
        ' UpdateRatio subtracts that height twice from the axis length.
        If m_YAxis.ShowTicks Then
            m_XAxis.TickHeight = m_tickHeight
        Else
            m_XAxis.TickHeight = 0
        End If

    End Sub

    ''' <summary>
    ''' Rounds to decimalPlaces, then divides or multiplies by a power of 1000 chosen from the floor
    ''' of the value's log10, and appends an SI prefix letter. For example 12345 has exponent 4 and
    ''' becomes 12.345K, while 0.5 has exponent -1 and becomes 500m. Zero, including values rounded
    ''' to zero, returns "0".
    ''' </summary>
    Private Shared Function ToEngineeringString(ByVal input As Double, ByVal decimalPlaces As Integer) As String
        Dim thisNumber As Double = Math.Round(input, decimalPlaces)
        Dim thisExponent As Double = Math.Log10(Math.Abs(thisNumber))
        Dim ReturnValue As String = "0"

        If Math.Abs(thisNumber) >= 1 Then
            ' Log10 of zero is computed above but only used inside these branches, which zero
            ' never enters.
            Select Case CInt(Math.Floor(thisExponent))
                Case 0 To 2
                    ReturnValue = (thisNumber).ToString
                Case 3 To 5
                    ReturnValue = (thisNumber / 1000).ToString() & "K"
                Case 6 To 8
                    ReturnValue = (thisNumber / 1000000).ToString & "M"
                Case 9 To 11
                    ReturnValue = (thisNumber / 1000000000).ToString & "G"
                Case 12 To 14
                    ReturnValue = (thisNumber / 1000000000000).ToString & "T"
                Case 15 To 17
                    ReturnValue = (thisNumber / 1000000000000000).ToString & "P"
                Case 18 To 20
                    ReturnValue = (thisNumber / 1000000000000000000).ToString & "E"
                Case 21 To 23
                    ReturnValue = (thisNumber / 1.0E+21).ToString & "Z"
                Case Else
                    ReturnValue = (thisNumber / 1.0E+24).ToString & "Y"
            End Select
        ElseIf Math.Abs(thisNumber) > 0 Then
            Select Case CInt(Math.Floor(thisExponent))
                Case -3 To -1
                    ReturnValue = (thisNumber * 1000).ToString & "m"
                Case -6 To -4
                    ReturnValue = (thisNumber * 1000000).ToString & "u"
                Case -9 To -7
                    ReturnValue = (thisNumber * 1000000000).ToString & "n"
                Case -12 To -10
                    ReturnValue = (thisNumber * 1000000000000).ToString & "p"
                Case -15 To -13
                    ReturnValue = (thisNumber * 1000000000000000).ToString & "f"
                Case -18 To -16
                    ReturnValue = (thisNumber * 1000000000000000000).ToString & "a"
                Case -21 To -19
                    ReturnValue = (thisNumber * 1.0E+21).ToString & "z"
                Case Else
                    ReturnValue = (thisNumber * 1.0E+24).ToString & "y"
            End Select
        End If
        Return ReturnValue
    End Function

    Private Shared Function DecimalPoints(ByVal x As Double) As Integer
        Dim s As String = x.ToString("F", Globalization.CultureInfo.InvariantCulture)
        If s.IndexOf("."c) <> -1 Then
            Return s.Length - 1 - s.IndexOf("."c)
        Else
            Return 0
        End If
    End Function

    Private Shared Function GetYOrientation(ByVal xOrientation As XYGraphOrientation) As XYGraphOrientation
        Select Case xOrientation
            Case XYGraphOrientation.Up
                Return XYGraphOrientation.Right
            Case XYGraphOrientation.Down
                Return XYGraphOrientation.Left
            Case XYGraphOrientation.Left
                Return XYGraphOrientation.Up
            Case XYGraphOrientation.Right
                Return XYGraphOrientation.Down
        End Select
    End Function

#End Region

#Region "Painting the Control"
    ''' <summary>
    ''' Draws the whole control from the rectangles CreateRectangles computed, in this order:
    ''' background, axis titles, tick bands, axis numbers, grid with traces and pointers, trace
    ''' labels, marker readout, and finally the border.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' Any exception while painting ends this paint pass silently at the empty Catch; whatever
        ' was drawn before it stays on screen.
        Try

            'Draw the background
            If (m_fullRect.Width > 0 AndAlso m_fullRect.Height > 0) Then
                ' m_fullRect is empty until CreateRectangles has run, and nothing is drawn while
                ' it is.
                Using theBrush As New SolidBrush(Me.Background)
                    e.Graphics.FillRectangle(theBrush, m_fullRect)
                End Using


                ' Find the points of the ticks in pixel coordinates
                Dim horzMajor As New Collections.Generic.List(Of Integer)
                ' Tick positions are converted to pixel lists once per paint and grouped by screen
                ' direction, not by axis. Horz lists hold screen X positions and vert lists screen
                ' Y positions, so DrawTicks, DrawAxis and DrawGrid can use them without knowing
                ' which axis is which.
                Dim horzText As New Collections.Generic.List(Of String)
                Dim horzMinor As New Collections.Generic.List(Of Integer)
                Dim vertMajor As New Collections.Generic.List(Of Integer)
                Dim vertText As New Collections.Generic.List(Of String)
                Dim vertMinor As New Collections.Generic.List(Of Integer)
                Dim tempPoint As Point

                ' In Up and Down the X axis feeds the horz lists; in Left and Right the Y axis
                ' does, and the X axis feeds the vert lists.
                If m_horizontal Then
                    ' Fill the horizontal ticks
                    horzMajor = New Collections.Generic.List(Of Integer)(m_XAxis.GetMajorTicks.Length)
                    horzText = New Collections.Generic.List(Of String)(m_XAxis.GetMajorTicks.Length)
                    horzMinor = New Collections.Generic.List(Of Integer)(m_XAxis.GetMinorTicks.Length)
                    vertMajor = New Collections.Generic.List(Of Integer)(m_YAxis.GetMajorTicks.Length)
                    vertText = New Collections.Generic.List(Of String)(m_YAxis.GetMajorTicks.Length)
                    vertMinor = New Collections.Generic.List(Of Integer)(m_YAxis.GetMinorTicks.Length)

                    For Each xMajor As Double In m_XAxis.GetMajorTicks()
                        ' Only one screen coordinate is kept, so the other graph coordinate is a
                        ' dummy 1, which is also a legal value on a logarithmic axis.
                        tempPoint = GraphPointToScreenPoint(New PointF(CType(xMajor, Single), 1))
                        horzMajor.Add(tempPoint.X)
                        ' Tick labels use the axis's ChosenFormat, which UpdateChosenFormat
                        ' resolves from Auto to a concrete format.
                        horzText.Add(m_XAxis.GetTickLabel(xMajor, m_XAxis.ChosenFormat))
                    Next

                    For Each xMinor As Double In m_XAxis.GetMinorTicks
                        tempPoint = GraphPointToScreenPoint(New PointF(CType(xMinor, Single), 1))
                        horzMinor.Add(tempPoint.X)
                    Next
                    ' Fill the vertical ticks
                    For Each yMajor As Double In m_YAxis.GetMajorTicks
                        tempPoint = GraphPointToScreenPoint(New PointF(1, CType(yMajor, Single)))
                        vertMajor.Add(tempPoint.Y)
                        vertText.Add(m_YAxis.GetTickLabel(yMajor, m_YAxis.ChosenFormat))
                    Next
                    For Each yMinor As Double In m_YAxis.GetMinorTicks
                        tempPoint = GraphPointToScreenPoint(New PointF(1, CType(yMinor, Single)))
                        vertMinor.Add(tempPoint.Y)
                    Next

                    ' Axis titles are drawn with a brush made from Pen; Up and Down use the
                    ' control font for them, while Left and Right use m_LabelFont.
                    Using theBrush As New SolidBrush(Me.Pen)
                        Using format As New StringFormat(StringFormatFlags.NoWrap)
                            format.Alignment = StringAlignment.Center
                            format.LineAlignment = StringAlignment.Center
                            format.Trimming = StringTrimming.EllipsisWord
                            ' Draw axis.
                            If m_XAxis.AxisLabel.Length > 0 Then
                                e.Graphics.DrawString(m_XAxis.AxisLabel, Me.Font, theBrush, m_bottomLabelRect, format)
                            End If
                            If m_YAxis.AxisLabel.Length > 0 Then
                                ' DirectionVertical turns the left-hand title on its side to fit
                                ' the narrow band beside the grid.
                                format.FormatFlags = format.FormatFlags Or StringFormatFlags.DirectionVertical
                                e.Graphics.DrawString(m_YAxis.AxisLabel, Me.Font, theBrush, m_leftLabelRect, format)
                            End If
                        End Using
                    End Using

                Else 'NOT horizontal
                    ' Fill the horizontal ticks
                    horzMajor = New Collections.Generic.List(Of Integer)(m_YAxis.GetMajorTicks.Length)
                    horzText = New Collections.Generic.List(Of String)(m_YAxis.GetMajorTicks.Length)
                    horzMinor = New Collections.Generic.List(Of Integer)(m_YAxis.GetMinorTicks.Length)
                    vertMajor = New Collections.Generic.List(Of Integer)(m_XAxis.GetMajorTicks.Length)
                    vertText = New Collections.Generic.List(Of String)(m_XAxis.GetMajorTicks.Length)
                    vertMinor = New Collections.Generic.List(Of Integer)(m_XAxis.GetMinorTicks.Length)

                    For Each yMajor As Double In m_YAxis.GetMajorTicks()
                        tempPoint = GraphPointToScreenPoint(New PointF(1, CType(yMajor, Single)))
                        horzMajor.Add(tempPoint.X)
                        horzText.Add(m_YAxis.GetTickLabel(yMajor, m_YAxis.ChosenFormat))
                    Next

                    For Each yMinor As Double In m_YAxis.GetMinorTicks()
                        tempPoint = GraphPointToScreenPoint(New PointF(1, CType(yMinor, Single)))
                        horzMinor.Add(tempPoint.X)
                    Next
                    ' Fill the vertical ticks
                    For Each xMajor As Double In m_XAxis.GetMajorTicks
                        tempPoint = GraphPointToScreenPoint(New PointF(CType(xMajor, Single), 1))
                        vertMajor.Add(tempPoint.Y)
                        vertText.Add(m_XAxis.GetTickLabel(xMajor, m_XAxis.ChosenFormat))
                    Next

                    For Each xMinor As Double In m_XAxis.GetMinorTicks
                        tempPoint = GraphPointToScreenPoint(New PointF(CType(xMinor, Single), 1))
                        vertMinor.Add(tempPoint.Y)
                    Next

                    Using theBrush As New SolidBrush(Me.Pen)
                        Using format As New StringFormat(StringFormatFlags.NoWrap)
                            format.Alignment = StringAlignment.Center
                            format.LineAlignment = StringAlignment.Center
                            format.Trimming = StringTrimming.EllipsisWord
                            ' Draw axis.
                            If m_YAxis.AxisLabel.Length > 0 Then
                                e.Graphics.DrawString(m_YAxis.AxisLabel, m_LabelFont, theBrush, m_bottomLabelRect, format)
                            End If
                            If m_XAxis.AxisLabel.Length > 0 Then
                                format.FormatFlags = format.FormatFlags Or StringFormatFlags.DirectionVertical
                                e.Graphics.DrawString(m_XAxis.AxisLabel, m_LabelFont, theBrush, m_leftLabelRect, format)
                            End If
                        End Using
                    End Using

                End If
                ' Draw ticks
                If (e.ClipRectangle.IntersectsWith(m_leftTickBarRect) _
                            OrElse e.ClipRectangle.IntersectsWith(m_rightTickBarRect) _
                            OrElse e.ClipRectangle.IntersectsWith(m_topTickBarRect) _
                            OrElse e.ClipRectangle.IntersectsWith(m_bottomTickBarRect)) Then
                    ' Each band is redrawn only when the clip rectangle touches it, so a repaint
                    ' limited to part of the control skips the rest. The grid call below has no
                    ' such test, because traces and pointers live there.
                    DrawTicks(e.Graphics, horzMajor, horzMinor, vertMajor, vertMinor)
                End If

                ' Draw axis.
                If (e.ClipRectangle.IntersectsWith(m_leftAxisRect) OrElse e.ClipRectangle.IntersectsWith(m_bottomAxisRect)) Then
                    DrawAxis(e.Graphics, horzMajor, horzText, vertMajor, vertText)
                End If


                'Draw Grids
                DrawGrid(e.Graphics, horzMajor, horzMinor, vertMajor, vertMinor)

                If e.ClipRectangle.IntersectsWith(m_traceLabelRect) Then
                    DrawTraceLabels(e.Graphics)
                End If


                ' Draw markers.
                If e.ClipRectangle.IntersectsWith(m_markerRect) Then
                    DrawMarkers(e.Graphics)
                End If

                ' Drawn last so the border lies over everything else.
                WidgetControl.CustomDrawing.RenderBorder(e.Graphics, m_fullRect, Color.Empty)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Draws major and minor tick marks in the four bands around the grid, clipped to those bands,
    ''' then outlines each band. In Up and Down the Y ticks are horizontal strokes in the left and
    ''' right bands and the X ticks are vertical strokes in the top and bottom bands; Left and Right
    ''' swap which axis feeds each pair.
    ''' </summary>
    Private Sub DrawTicks(ByVal g As Graphics, _
                              ByVal horzMajor As Collections.Generic.List(Of Integer), _
                              ByVal horzMinor As Collections.Generic.List(Of Integer), _
                              ByVal vertMajor As Collections.Generic.List(Of Integer), _
                              ByVal vertMinor As Collections.Generic.List(Of Integer))

        ' Save clip rext
        Dim savedClip As RectangleF = g.ClipBounds

        If m_horizontal Then

            'Draw the Y ticks
            If m_YAxis.ShowTicks Then
                ' Narrow the clip rectangle
                g.SetClip(inflateRect(m_leftTickBarRect))
                ' Union lets one clip cover both bands of the pair; inflateRect keeps their
                ' outlines from being cut.
                g.SetClip(inflateRect(m_rightTickBarRect), CombineMode.Union)

                For Each y As Integer In vertMajor
                    g.DrawLine(m_truePen, m_leftTickBarRect.Left, y, m_leftTickBarRect.Right, y)
                    g.DrawLine(m_truePen, m_rightTickBarRect.Left, y, m_rightTickBarRect.Right, y)
                Next

                For Each y As Integer In vertMinor
                    ' Minor ticks are inset 2 pixels at each end so they read shorter than major
                    ' ticks.
                    g.DrawLine(m_truePen, m_leftTickBarRect.Left + 2, y, m_leftTickBarRect.Right - 2, y)
                    g.DrawLine(m_truePen, m_rightTickBarRect.Left + 2, y, m_rightTickBarRect.Right - 2, y)
                Next
                g.DrawRectangle(Pens.Black, m_leftTickBarRect)
                g.DrawRectangle(Pens.Black, m_rightTickBarRect)
            End If

            'Draw the Major X, Vertical ticks.
            If m_XAxis.ShowTicks Then
                ' Narrow the clip rectangle
                g.SetClip(inflateRect(m_topTickBarRect))
                g.SetClip(inflateRect(m_bottomTickBarRect), CombineMode.Union)

                For Each x As Integer In horzMajor
                    g.DrawLine(m_truePen, x, m_topTickBarRect.Top, x, m_topTickBarRect.Bottom)
                    g.DrawLine(m_truePen, x, m_bottomTickBarRect.Top, x, m_bottomTickBarRect.Bottom)
                Next
                'Draw the minor X ticks
                For Each x As Integer In horzMinor
                    g.DrawLine(m_truePen, x, m_topTickBarRect.Top + 2, x, m_topTickBarRect.Bottom - 2)
                    g.DrawLine(m_truePen, x, m_bottomTickBarRect.Top + 2, x, m_bottomTickBarRect.Bottom - 2)
                Next
                g.DrawRectangle(Pens.Black, m_topTickBarRect)
                g.DrawRectangle(Pens.Black, m_bottomTickBarRect)
            End If

        Else

            'Draw the Y ticks
            If m_YAxis.ShowTicks Then
                ' Narrow the clip rectangle
                g.SetClip(inflateRect(m_topTickBarRect))
                g.SetClip(inflateRect(m_bottomTickBarRect), CombineMode.Union)
                'Draw the Major Y ticks
                For Each x As Integer In horzMajor
                    g.DrawLine(m_truePen, x, m_topTickBarRect.Top, x, m_topTickBarRect.Bottom)
                    g.DrawLine(m_truePen, x, m_bottomTickBarRect.Top, x, m_bottomTickBarRect.Bottom)
                Next
                'Draw the minor Y ticks
                For Each x As Integer In horzMinor
                    g.DrawLine(m_truePen, x, m_topTickBarRect.Top + 2, x, m_topTickBarRect.Bottom - 2)
                    g.DrawLine(m_truePen, x, m_bottomTickBarRect.Top + 2, x, m_bottomTickBarRect.Bottom - 2)
                Next
                g.DrawRectangle(Pens.Black, m_topTickBarRect)
                g.DrawRectangle(Pens.Black, m_bottomTickBarRect)
            End If

            If m_XAxis.ShowTicks Then
                ' Narrow the clip rectangle
                g.SetClip(inflateRect(m_leftTickBarRect))
                g.SetClip(inflateRect(m_rightTickBarRect), CombineMode.Union)
                'Draw the Major X, Vertical ticks.
                For Each y As Integer In vertMajor
                    g.DrawLine(m_truePen, m_leftTickBarRect.Left, y, m_leftTickBarRect.Right, y)
                    g.DrawLine(m_truePen, m_rightTickBarRect.Left, y, m_rightTickBarRect.Right, y)
                Next
                'Draw the minor X ticks
                For Each y As Integer In vertMinor
                    g.DrawLine(m_truePen, m_leftTickBarRect.Left + 2, y, m_leftTickBarRect.Right - 2, y)
                    g.DrawLine(m_truePen, m_rightTickBarRect.Left + 2, y, m_rightTickBarRect.Right - 2, y)
                Next
                g.DrawRectangle(Pens.Black, m_leftTickBarRect)
                g.DrawRectangle(Pens.Black, m_rightTickBarRect)
            End If

        End If

        ' Restore clip rectangle
        g.SetClip(savedClip)
    End Sub

    ''' <summary>
    ''' Writes the major tick labels into the left and bottom number bands, with the clip set to
    ''' those two bands.
    ''' </summary>
    Private Sub DrawAxis(ByVal g As Graphics, ByVal horzMajor As Collections.Generic.List(Of Integer), _
                             ByVal horzText As Collections.Generic.List(Of String), ByVal vertMajor As Collections.Generic.List(Of Integer), _
                             ByVal vertText As Collections.Generic.List(Of String))
        ' Save clip rext
        Dim savedClip As RectangleF = g.ClipBounds
        g.SetClip(inflateRect(m_leftAxisRect))
        g.SetClip(inflateRect(m_bottomAxisRect), CombineMode.Union)

        ' offset centres a FontHeight-tall text box on each tick position: half the font height
        ' plus one pixel above it.
        Dim offset As Integer = CInt(FontHeight / 2) + 1

        If m_horizontal Then
            'Draw the vertical axis
            Using format As New StringFormat(StringFormatFlags.NoWrap)
                format.Alignment = StringAlignment.Center
                format.LineAlignment = StringAlignment.Center
                ' Left-band labels get one FontHeight-high box per major tick, as wide as the band
                ' and centred on the tick.
                If (m_YAxis.ShowNumbering) Then
                    For i As Integer = 0 To vertMajor.Count - 1
                        g.DrawString(vertText(i), Me.Font, m_trueBrush, _
                                     New Rectangle(m_leftAxisRect.Left, vertMajor(i) - offset, _
                                                   m_leftAxisRect.Width, FontHeight), _
                                     format)
                    Next
                    g.DrawRectangle(m_truePen, m_leftAxisRect)
                End If

                ' Bottom labels are drawn rotated with DirectionVertical. That is why
                ' CreateRectangles sizes the bottom band's height, like the left band's width,
                ' from Digits characters.
                format.FormatFlags = format.FormatFlags Or StringFormatFlags.DirectionVertical
                'Draw the horizontal axis
                If (m_XAxis.ShowNumbering) Then
                    For i As Integer = 0 To horzMajor.Count - 1
                        g.DrawString(horzText(i), Me.Font, m_trueBrush, _
                                    New Rectangle(horzMajor(i) - offset, _
                                                  m_bottomAxisRect.Top, FontHeight, m_bottomAxisRect.Height), _
                                    format)
                    Next
                    g.DrawRectangle(m_truePen, m_bottomAxisRect)
                End If
            End Using
        Else

            Using format As New StringFormat(StringFormatFlags.NoWrap)
                format.Alignment = StringAlignment.Center
                format.LineAlignment = StringAlignment.Center

                'Draw the horizontal axis
                If (m_XAxis.ShowNumbering) Then
                    ' In Left and Right the X axis feeds the vert lists, so X's ShowNumbering
                    ' governs the left band here and Y's governs the bottom band.
                    For i As Integer = 0 To vertMajor.Count - 1
                        g.DrawString(vertText(i), Me.Font, m_trueBrush, _
                                     New Rectangle(m_leftAxisRect.Left, vertMajor(i) - offset, m_leftAxisRect.Width, _
                                                   FontHeight), _
                                     format)
                    Next
                    g.DrawRectangle(m_truePen, m_leftAxisRect)
                End If

                format.FormatFlags = format.FormatFlags Or StringFormatFlags.DirectionVertical
                'Draw the vertical Axis
                If (m_YAxis.ShowNumbering) Then
                    For i As Integer = 0 To horzMajor.Count - 1
                        g.DrawString(horzText(i), Me.Font, m_trueBrush, _
                                     New Rectangle(horzMajor(i) - offset, _
                                                   m_bottomAxisRect.Top, FontHeight, m_bottomAxisRect.Height), _
                                     format)
                    Next
                    g.DrawRectangle(m_truePen, m_bottomAxisRect)

                End If
            End Using

        End If

        ' Restore clip rectangle
        g.SetClip(savedClip)
    End Sub

    ''' <summary>
    ''' Fills the grid box, draws the major and optional minor grid lines, every trace and the
    ''' marker pointers, all clipped to the grid, then outlines it.
    ''' </summary>
    Private Sub DrawGrid(ByVal g As Graphics, _
                         ByVal horzMajor As Collections.Generic.List(Of Integer), _
                         ByVal horzMinor As Collections.Generic.List(Of Integer), _
                         ByVal vertMajor As Collections.Generic.List(Of Integer), _
                         ByVal vertMinor As Collections.Generic.List(Of Integer))

        ' Save clip rext
        Dim savedClip As RectangleF = g.ClipBounds
        ' Clipping to the grid cuts off trace segments and pointers that fall outside the visible
        ' span.
        g.SetClip(inflateRect(m_gridRect))

        ' Fill the grid box
        If (m_appearance = WidgetControl.Appearance.Custom) Then
            ' Custom appearance fades diagonally from a much lighter tint of TraceBackground to
            ' the colour itself.
            Using theBrush As New LinearGradientBrush(m_gridRect, _
                        ControlPaint.LightLight(m_TraceBackground), _
                        m_TraceBackground, _
                        LinearGradientMode.ForwardDiagonal)

                g.FillRectangle(theBrush, m_gridRect)
            End Using
        Else
            Using theBrush As New SolidBrush(m_TraceBackground)
                g.FillRectangle(theBrush, m_gridRect)
            End Using
        End If
        ' Draw the major grid lines
        If ShowGrid <> XYGraphShowGrid.None Then
            ' Draw normal grid lines.
            Using linePen As New Pen(GridPen, 1)
                ' Major lines are drawn for both the Major and Minor settings; Minor adds lighter
                ' dotted lines at the minor ticks.
                For Each x As Integer In horzMajor
                    g.DrawLine(linePen, x, m_gridRect.Top, x, m_gridRect.Bottom)
                Next
                For Each y As Integer In vertMajor
                    g.DrawLine(linePen, m_gridRect.Left, y, m_gridRect.Right, y)
                Next
            End Using
        End If

        ' Draw the minor grid lines
        If ShowGrid = XYGraphShowGrid.Minor Then
            ' Draw light gray grid lines.
            Using linePen As New Pen(ControlPaint.Light(GridPen), 1)
                linePen.DashStyle = DashStyle.Dot
                For Each x As Integer In horzMinor
                    g.DrawLine(linePen, x, m_gridRect.Top, x, m_gridRect.Bottom)
                Next
                For Each y As Integer In vertMinor
                    g.DrawLine(linePen, m_gridRect.Left, y, m_gridRect.Right, y)
                Next
            End Using
        End If

        ' Draw the traces
        For Each trace As XYGraphTrace In m_traces
            ' Traces are drawn in list order, so higher-numbered traces paint over lower ones, and
            ' the marker pointers go on top of all traces.
            DrawTrace(g, trace)
        Next

        ' Draw the marker lines.
        DrawMarkerPointers(g)

        ' Draw rectangle around grid box.
        g.DrawRectangle(Pens.Black, m_gridRect)

        'Deallocate the clipRectangle
        g.SetClip(savedClip)
    End Sub

    '
    ' Method to draw a single trace.  This decouples DrawGrid from the Trace class
    Private Sub DrawTrace(ByVal g As Graphics, ByVal t As XYGraphTrace)

        ' Hidden traces draw neither lines nor symbols.
        If t.TraceVisible Then
            ' Draw trace lines.
            ' Find the start and end indexes values in the current zoom.
            Dim startEndPoint As Size = t.GetStartEndPoint(m_XAxis.GetRange, m_XAxis.Origin)
            ' GetStartEndPoint packs the first and last indices inside the X span into a Size, as
            ' Width and Height; Width -1 means no point lies inside.
            If (startEndPoint.Width <> -1) Then
                ' Shove the points in a new pointf array to be drawn.

                Dim j As Integer
                Dim screenPoint As Point
                ' Lines are drawn unless the point symbol is negative.
                If (t.PointSymbol > -1) Then
                    Dim prevScreenPoint As Point
                    ' The polyline starts at the point stored just before the first visible one,
                    ' so the segment entering the view from the left is drawn and then clipped at
                    ' the grid edge.
                    If startEndPoint.Width > 0 Then
                        prevScreenPoint = GraphPointToScreenPoint(t.Values(startEndPoint.Width - 1))
                    Else
                        prevScreenPoint = GraphPointToScreenPoint(t.Values(startEndPoint.Width))
                    End If
                    For j = startEndPoint.Width To startEndPoint.Height
                        screenPoint = GraphPointToScreenPoint(t.Values(j))
                        g.DrawLine(t.TrueTracePen, prevScreenPoint, screenPoint)
                        prevScreenPoint = screenPoint
                    Next
                End If

                ' Draw points, if requested.
                If (t.PointImage IsNot Nothing) Then
                    ' Symbol bitmaps are black; the colour map swaps black for the trace's colour
                    ' so symbols match the line.
                    Dim theAttrib As New System.Drawing.Imaging.ImageAttributes
                    Dim cMap As New System.Drawing.Imaging.ColorMap
                    cMap.OldColor = Color.Black
                    cMap.NewColor = t.TracePen
                    theAttrib.SetRemapTable(New System.Drawing.Imaging.ColorMap() {cMap})
                    For j = startEndPoint.Width To startEndPoint.Height
                        screenPoint = GraphPointToScreenPoint(t.Values(j))
                        ' Each symbol goes into a 6 by 6 box whose corner is 2 pixels left of and
                        ' above the point.
                        g.DrawImage(t.PointImage, New Rectangle(screenPoint.X - 2, screenPoint.Y - 2, 6, 6), 0, 0, t.PointImage.Width, t.PointImage.Height, GraphicsUnit.Pixel, theAttrib)
                    Next
                    theAttrib.Dispose()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' m_traceLines and m_traceLabels come from the layout. Labels flow left to right and wrap
    ''' after labelsPerRow columns.
    ''' </summary>
    Private Sub DrawTraceLabels(ByVal g As Graphics)
        ' Draw trace labels
        If (m_traceLines > 0) Then
            ' beginPos is the column and beginLine the row of the next label cell.
            Dim beginLine As Integer = 0
            Dim beginPos As Integer = 0
            If (m_appearance = WidgetControl.Appearance.Custom) Then
                Using theBrush As New LinearGradientBrush(m_traceLabelRect, _
                            ControlPaint.LightLight(m_TraceBackground), _
                            m_TraceBackground, _
                            LinearGradientMode.ForwardDiagonal)
                    g.FillRectangle(theBrush, m_traceLabelRect)
                End Using
            Else
                Using theBrush As New SolidBrush(m_TraceBackground)
                    g.FillRectangle(theBrush, m_traceLabelRect)
                End Using
            End If

            ' Assigning to Integer rounds half to even:
            ' 7 labels on 2 lines gives 4, and 5 on 2 gives 2.
            Dim labelsPerRow As Integer = m_traceLabels / m_traceLines

            Using format As New StringFormat(StringFormatFlags.NoWrap)
                format.Alignment = StringAlignment.Center
                Dim thisRect As Rectangle

                For Each T As XYGraphTrace In m_traces
                    If Not String.IsNullOrEmpty(T.TraceLabel) AndAlso T.TraceVisible Then
                        ' Each cell is the band width divided by labelsPerRow wide and 1.5 font
                        ' heights tall, the same row height CreateRectangles used to size the
                        ' band.
                        thisRect = New Rectangle( _
                                            m_traceLabelRect.Left + (beginPos * CInt(m_traceLabelRect.Width / labelsPerRow)), _
                                            m_traceLabelRect.Top + CInt(beginLine * FontHeight * 1.5), _
                                            CInt(m_traceLabelRect.Width / labelsPerRow), _
                                            CInt(FontHeight * 1.5))

                        ' Label text is drawn in the trace's own colour.
                        g.DrawString(T.TraceLabel, m_LabelFont, T.TrueTraceBrush, thisRect, format)

                        ' After the last column, the next label wraps to column 0 of the following
                        ' row.
                        If (beginPos < labelsPerRow - 1) Then
                            beginPos += 1
                        Else
                            beginPos = 0
                            beginLine += 1
                        End If

                        ' Draw trace lines
                        If T.PointSymbol > -1 Then
                            g.DrawLine(T.TrueTracePen, thisRect.Left + 5, thisRect.Bottom - 3, thisRect.Right - 5, thisRect.Bottom - 3)
                        End If

                        If T.PointImage IsNot Nothing Then
                            Dim theAttrib As New System.Drawing.Imaging.ImageAttributes
                            Dim cMap As New System.Drawing.Imaging.ColorMap
                            cMap.OldColor = Color.Black
                            cMap.NewColor = T.TracePen
                            theAttrib.SetRemapTable(New System.Drawing.Imaging.ColorMap() {cMap})
                            ' Five symbols, spaced a quarter of the cell's inner width apart; a
                            ' 110-pixel cell steps by 25 from Left + 5 to Right - 5.
                            For i As Integer = thisRect.Left + 5 To thisRect.Right - 5 Step ((thisRect.Width - 10) / 4)
                                g.DrawImage(T.PointImage, New Rectangle(i, thisRect.Bottom - 5, 6, 6), 0, 0, 6, 6, GraphicsUnit.Pixel, theAttrib)
                            Next
                            theAttrib.Dispose()
                        End If
                    End If
                Next

            End Using

            ' Draw rectangle around labels.
            g.DrawRectangle(Pens.Black, m_traceLabelRect)
        End If
    End Sub

    ''' <summary>
    ''' Marker 1's pointer sits below its point pointing up and marker 2's sits above its point
    ''' pointing down, so both stay visible when the markers share a point. Pointers take the colour
    ''' of the trace each marker follows; the trace numbers are 1-based, hence the -1.
    ''' </summary>
    Private Sub DrawMarkerPointers(ByVal g As Graphics)
        If (Marker <> XYGraphGraphMarker.None) Then

            ' Draw marker 1.
            If (Marker = XYGraphGraphMarker.One) Then
                DrawPointer(g, m_traces(m_Marker1Trace - 1).TrueTracePen, GraphPointToScreenPoint(New PointF(m_Marker1X, m_Marker1Y)), True)
            Else
                DrawPointer(g, m_traces(m_Marker1Trace - 1).TrueTracePen, GraphPointToScreenPoint(New PointF(m_Marker1X, m_Marker1Y)), True)
                DrawPointer(g, m_traces(m_Marker2Trace - 1).TrueTracePen, GraphPointToScreenPoint(New PointF(m_Marker2X, m_Marker2Y)), False)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Draws the readout rows below the grid for the current marker mode.
    ''' </summary>
    Private Sub DrawMarkers(ByVal g As Graphics)

        If (Marker <> XYGraphGraphMarker.None) Then
            Using topPen As New Pen(Pen)

                'Draw the markers into the image.
                Select Case Marker
                    Case XYGraphGraphMarker.None
                        Return
                    Case XYGraphGraphMarker.One
                        ' One uses the whole m_markerRect, which CreateRectangles sizes to a
                        ' single row, so it matches m_marker1Rect.
                        DrawMarker(g, m_markerRect, 1)
                    Case XYGraphGraphMarker.Two
                        DrawMarker(g, m_marker1Rect, 1)
                        DrawMarker(g, m_marker2Rect, 2)
                    Case XYGraphGraphMarker.Delta
                        ' Delta and Ratio add a third row, showing marker 1 minus marker 2 or
                        ' marker 1 over marker 2.
                        DrawMarker(g, m_marker1Rect, 1)
                        DrawMarker(g, m_marker2Rect, 2)
                        DrawMarker(g, m_marker3Rect, 3)
                    Case XYGraphGraphMarker.Ratio
                        DrawMarker(g, m_marker1Rect, 1)
                        DrawMarker(g, m_marker2Rect, 2)
                        DrawMarker(g, m_marker3Rect, 3)
                End Select
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Adds one pixel to width and height. A one-pixel GDI+ outline from DrawRectangle covers Width
    ''' + 1 and Height + 1 pixels, so a clip of exactly the rectangle would cut its right and bottom
    ''' edges.
    ''' </summary>
    Private Shared Function inflateRect(ByVal rect As Rectangle) As Rectangle
        Return New Rectangle(rect.X, rect.Y, rect.Width + 1, rect.Height + 1)
    End Function

    ''' <summary>
    ''' Lays out one readout row from left to right: a button six characters wide holding a pointer
    ''' and the trace number, then two boxes for the X and Y text.
    ''' </summary>
    Private Sub DrawMarker(ByVal g As Graphics, ByVal rect As Rectangle, ByVal position As Integer)

        ' The button is inset 2 pixels in the row; the pointer box is inset 4 more and is one
        ' character wide.
        Dim pointerRect As New Rectangle(rect.X + 2, rect.Y + 2, m_fontWidth * 6, rect.Height - 4)
        Dim markerRect As New Rectangle(pointerRect.X + 4, pointerRect.Y + 4, m_fontWidth, pointerRect.Height - 8)
        Dim textRect As New Rectangle(markerRect.Right, pointerRect.Top, pointerRect.Width - (markerRect.Width + 2), pointerRect.Height)
        ' xRect takes half the width to the right of the button and yRect the rest. With a
        ' 400-pixel client the row runs from 2 to 398; with 7-pixel characters the button spans 4
        ' to 46, xRect 48 to 220 and yRect 222 to 396.
        Dim xRect As New Rectangle(pointerRect.Right + 2, rect.Y + 2, (rect.Width - pointerRect.Right - 6) / 2, rect.Height - 4)
        Dim yRect As New Rectangle(xRect.Right + 2, rect.Y + 2, rect.Right - 2 - xRect.Right - 2, rect.Height - 4)

        ' Draw the control rectangle.
        Using theBrush As New SolidBrush(TraceBackground)
            ' The row named by m_selectedMarker is drawn as a pushed button.
            If (m_selectedMarker = position) Then
                WidgetControl.CustomDrawing.RenderButton(g, pointerRect, TraceBackground, ButtonState.Pushed, True)
            Else
                WidgetControl.CustomDrawing.RenderButton(g, pointerRect, TraceBackground, ButtonState.Normal, True)
            End If
        End Using
        g.DrawRectangles(m_truePen, {xRect, yRect})
        Using theFormat As New StringFormat(StringFormatFlags.NoWrap)
            theFormat.LineAlignment = StringAlignment.Center

            If (position = 1) Then
                ' Draw the marker 1
                theFormat.Alignment = StringAlignment.Center
                DrawPointer(g, m_traces(m_Marker1Trace - 1).TrueTracePen, markerRect, True)
                Using theBrush As New SolidBrush(m_traces(m_Marker1Trace - 1).TracePen)
                    ' The trace number, after a space, is drawn in that trace's colour beside the
                    ' pointer.
                    g.DrawString(" " & m_Marker1Trace.ToString(), Me.Font, theBrush, textRect, theFormat)
                End Using

                theFormat.Alignment = StringAlignment.Near
                ' Values use Double.ToString in the current culture, not the axis number format.
                g.DrawString("X1 : " & m_Marker1X.ToString(), Me.Font, m_trueBrush, xRect, theFormat)
                g.DrawString("Y1 : " & m_Marker1Y.ToString(), Me.Font, m_trueBrush, yRect, theFormat)

                ' Draw marker 2.
            ElseIf (position = 2) Then
                theFormat.Alignment = StringAlignment.Center
                DrawPointer(g, m_traces(m_Marker2Trace - 1).TrueTracePen, markerRect, False)
                Using theBrush As New SolidBrush(m_traces(m_Marker2Trace - 1).TracePen)
                    g.DrawString(" " & m_Marker2Trace.ToString(), Me.Font, theBrush, textRect, theFormat)
                End Using

                theFormat.Alignment = StringAlignment.Near
                g.DrawString("X2 : " & m_Marker2X.ToString(), Me.Font, m_trueBrush, xRect, theFormat)
                g.DrawString("Y2 : " & m_Marker2Y.ToString(), Me.Font, m_trueBrush, yRect, theFormat)

                ' Draw marker slash.
            ElseIf (position = 3) Then
                ' Row 3 shows both pointers separated by a glyph, '-' for Delta or '\' for Ratio,
                ' then the two results.
                Dim rectSlash As New Rectangle(markerRect.Right + 4, pointerRect.Top, m_fontWidth, pointerRect.Height)
                Dim pointer2Rect As New Rectangle(rectSlash.Right + 4, pointerRect.Y + 4, m_fontWidth, pointerRect.Height - 8)

                Using theBrush As New SolidBrush(m_traces(m_Marker1Trace - 1).TracePen)
                    theFormat.Alignment = StringAlignment.Center
                    theFormat.LineAlignment = StringAlignment.Center
                    DrawPointer(g, m_traces(m_Marker1Trace - 1).TrueTracePen, markerRect, True)
                    DrawPointer(g, m_traces(m_Marker2Trace - 1).TrueTracePen, pointer2Rect, False)

                    ' Draw delta text.
                    If (Marker = XYGraphGraphMarker.Delta) Then
                        g.DrawString("-", Me.Font, theBrush, rectSlash, theFormat)
                        theFormat.Alignment = StringAlignment.Near
                        ' The difference is marker 1 minus marker 2: X1 5 and X2 3 give DX 2.
                        g.DrawString("DX : " & (m_Marker1X - m_Marker2X).ToString(), Me.Font, m_trueBrush, xRect, theFormat)
                        g.DrawString("DY : " & (m_Marker1Y - m_Marker2Y).ToString(), Me.Font, m_trueBrush, yRect, theFormat)
                        ' Draw ratio text.
                    Else
                        g.DrawString("\", Me.Font, theBrush, rectSlash, theFormat)
                        theFormat.Alignment = StringAlignment.Near
                        ' The ratio is marker 1 over marker 2; a zero divisor shows asterisks
                        ' instead of a division result.
                        If (m_Marker2X <> 0) Then
                            g.DrawString("RX : " & (m_Marker1X / m_Marker2X).ToString(), Me.Font, m_trueBrush, xRect, theFormat)
                        Else
                            g.DrawString("RX : ********", Me.Font, m_trueBrush, xRect, theFormat)
                        End If
                        If (m_Marker2Y <> 0) Then
                            g.DrawString("RY : " & (m_Marker1Y / m_Marker2Y).ToString(), Me.Font, m_trueBrush, yRect, theFormat)
                        Else
                            g.DrawString("RY : ********", Me.Font, m_trueBrush, yRect, theFormat)
                        End If
                    End If
                End Using
            End If
        End Using
    End Sub


    ''' <summary>
    ''' Builds a one-character-wide, FontHeight-tall box below the point for an up pointer and above
    ''' it for a down pointer, so the tip touches the point.
    ''' </summary>
    Private Sub DrawPointer(ByVal g As Graphics, ByVal p As Pen, ByVal pnt As Point, ByVal up As Boolean)
        Dim pointerRect As Rectangle

        If (up = False) Then
            pointerRect = New Rectangle(pnt.X - CInt(m_fontWidth / 2), pnt.Y - FontHeight, m_fontWidth, FontHeight)
        Else
            pointerRect = New Rectangle(pnt.X - CInt(m_fontWidth / 2), pnt.Y, m_fontWidth, FontHeight)
        End If

        DrawPointer(g, p, pointerRect, up)
    End Sub

    ''' <summary>
    ''' Draws a triangle outline: up puts the tip at the top middle and the base along the bottom,
    ''' and down does the reverse. The first point is repeated to close the shape.
    ''' </summary>
    Private Shared Sub DrawPointer(ByVal g As Graphics, ByVal p As Pen, ByVal rect As Rectangle, ByVal up As Boolean)

        Dim w As Integer = rect.X + CInt(rect.Width / 2)

        If (up = True) Then
            g.DrawLines(p, New Point() _
                            {New Point(w, rect.Top), _
                             New Point(rect.Right, rect.Bottom), _
                             New Point(rect.Left, rect.Bottom), _
                             New Point(w, rect.Top)})
        Else
            g.DrawLines(p, New Point() _
                            {New Point(w, rect.Bottom), _
                             New Point(rect.Right, rect.Top), _
                             New Point(rect.Left, rect.Top), _
                             New Point(w, rect.Bottom)})
        End If
    End Sub

    ' Routine to find the closest trace point.
    Private Function ChooseMarker(ByVal clickPoint As Point, Optional ByVal Closest As Boolean = True) As Integer
        ' Exit if we are in one marker mode.
        If Marker = XYGraphGraphMarker.One Then Return 1

        ' Compares squared pixel distances from the click to both markers. Closest True, used for
        ' left clicks, returns the nearer marker, and False, used for right clicks, returns the
        ' farther one; on a tie, Closest gives marker 1.
        Dim marker1Point As Point = GraphPointToScreenPoint(New PointF(m_Marker1X, m_Marker1Y))
        Dim marker2Point As Point = GraphPointToScreenPoint(New PointF(m_Marker2X, m_Marker2Y))

        If (SquaredDistance(clickPoint, marker1Point) > SquaredDistance(clickPoint, marker2Point)) Then
            If Closest Then
                Return 2
            Else
                Return 1
            End If

        Else
            If Closest Then
                Return 1
            Else
                Return 2
            End If
        End If
    End Function

    ''' <summary>
    ''' Finds the point of the marker's trace nearest the click in screen pixels, among the points
    ''' GetVisiblePoints reports inside the X span.
    ''' </summary>
    Private Function ClosestTracePoint(ByVal clickPoint As Point, ByVal markerNumber As Integer) As PointF
        Dim ret As New PointF(0, 0)
        Dim thisTrace As XYGraphTrace = Nothing

        ' Gather trace.
        If (markerNumber = 1) Then
            thisTrace = m_traces(m_Marker1Trace - 1)

        Else
            thisTrace = m_traces(m_Marker2Trace - 1)
        End If

        ' Find closest point.
        Dim index As Integer = 0
        For Each i As Integer In thisTrace.GetVisiblePoints(m_XAxis.GetRange, m_XAxis.Origin)
            ' index starts at 0, the trace's first point, and each visible point nearer the click
            ' than the current best replaces it.
            If SquaredDistance(clickPoint, GraphPointToScreenPoint(thisTrace.Values(i))) < SquaredDistance(clickPoint, GraphPointToScreenPoint(thisTrace.Values(index))) Then
                index = i
            End If
        Next

        ' Return point
        If (thisTrace.Values.Count > index) Then ret = thisTrace.Values(index)


        ' An empty trace leaves the result at (0, 0).
        Return ret
    End Function

    ''' <summary>
    ''' Finds the index of the visible point nearest the marker's current position, measured in
    ''' graph units; the arrow keys step from this index.
    ''' </summary>
    Private Function ClosestTraceIndex(ByVal markerNumber As Integer) As Integer
        Dim thisTrace As XYGraphTrace = Nothing
        Dim thisPoint As PointF

        ' Gather trace.
        If (markerNumber = 1) Then
            thisTrace = m_traces(m_Marker1Trace - 1)
            thisPoint = New PointF(m_Marker1X, m_Marker1Y)

        Else
            thisTrace = m_traces(m_Marker2Trace - 1)
            thisPoint = New PointF(m_Marker2X, m_Marker2Y)
        End If

        ' Find closest point.
        Dim index As Integer = 0
        For Each i As Integer In thisTrace.GetVisiblePoints(m_XAxis.GetRange, m_XAxis.Origin)
            If SquaredDistance(thisPoint, thisTrace.Values(i)) < SquaredDistance(thisPoint, thisTrace.Values(index)) Then
                index = i
            End If
        Next


        Return index
    End Function

    ''' <summary>
    ''' The first point of a trace (1-based), or the axis origins when it has no points yet, as Home
    ''' does.
    ''' </summary>
    Private Function FirstPointOrOrigin(ByVal traceNumber As Integer) As PointF
        If m_traces(traceNumber - 1).ValidPoints > 0 Then
            Return m_traces(traceNumber - 1).Values(0)
        End If
        Return New PointF(m_XAxis.Origin, m_YAxis.Origin)
    End Function

    ''' <summary>
    ''' Squared distance is enough to compare which point is nearer, so no square root is taken.
    ''' </summary>
    Private Shared Function SquaredDistance(ByVal point1 As Point, ByVal point2 As Point) As Double
        Return Math.Abs((point2.X - point1.X) ^ 2 + (point2.Y - point1.Y) ^ 2)
    End Function

    Private Shared Function SquaredDistance(ByVal point1 As PointF, ByVal point2 As PointF) As Double
        Return Math.Abs((point2.X - point1.X) ^ 2 + (point2.Y - point1.Y) ^ 2)
    End Function

    ''' <summary>
    ''' Maps graph units to client pixels inside m_gridRect, using each axis's origin and Ratio
    ''' (pixels per unit, or per decade on a log axis).
    ''' </summary>
    Private Function GraphPointToScreenPoint(ByVal graphPoint As PointF) As Point
        Dim screenX As Double
        Dim screenY As Double
        Dim graphOriginX As Double
        Dim graphOriginY As Double

        ' Fix the graphX problems.
        If m_XAxis.Logarithmic Then
            ' On a log axis both the origin and the value are taken as log10; values at or below
            ' zero map as if they were 1.
            graphOriginX = Math.Log10(m_XAxis.Origin)
            If graphPoint.X <= 0 Then
                screenX = 0
            Else
                screenX = Math.Log10(graphPoint.X)
            End If
        Else
            graphOriginX = m_XAxis.Origin
            screenX = graphPoint.X
        End If
        If m_YAxis.Logarithmic Then

            graphOriginY = Math.Log10(m_YAxis.Origin)
            If graphPoint.Y <= 0 Then
                screenY = 0
            Else
                screenY = Math.Log10(graphPoint.Y)
            End If
        Else
            graphOriginY = m_YAxis.Origin
            screenY = graphPoint.Y
        End If

        ' Up: X grows rightward from the grid's left edge and Y upward from its bottom. Down
        ' mirrors both: X leftward from the right edge, Y downward from the top. Left: Y leftward
        ' from the right edge, X upward from the bottom. Right: Y rightward from the left edge, X
        ' downward from the top. Example, Up: origin 0, 40 pixels per unit, grid left 50, x 2.5
        ' maps to 150. Conversion to Integer rounds half to even.
        If (Orientation = XYGraphOrientation.Up) Then
            Return New Point(CType(((screenX - graphOriginX) * m_XAxis.Ratio + m_gridRect.Left), Integer), _
                             CType(m_gridRect.Bottom - ((screenY - graphOriginY) * m_YAxis.Ratio), Integer))

        ElseIf (Orientation = XYGraphOrientation.Down) Then
            Return New Point(CType((m_gridRect.Right - (screenX - graphOriginX) * m_XAxis.Ratio), Integer), _
                             CType((m_gridRect.Top + ((screenY - graphOriginY) * m_YAxis.Ratio)), Integer))

        ElseIf (Orientation = XYGraphOrientation.Left) Then
            Return New Point(CType(m_gridRect.Right - ((screenY - graphOriginY) * m_YAxis.Ratio), Integer), _
                             CType(m_gridRect.Bottom - ((screenX - graphOriginX) * m_XAxis.Ratio), Integer))
        Else
            Return New Point(CType(((screenY - graphOriginY) * m_YAxis.Ratio + m_gridRect.Left), Integer), _
                             CType(m_gridRect.Top + ((screenX - graphOriginX) * m_XAxis.Ratio), Integer))

        End If

    End Function

    ''' <summary>
    ''' Inverse of GraphPointToScreenPoint for each orientation; on a log axis the linear result is
    ''' a log10 value and is raised back to 10^x.
    ''' </summary>
    Private Function ScreenPointToGraphPoint(ByVal screenPoint As Point) As PointF
        Dim graphCoord As PointF
        'Fix the graphX problems.
        Dim graphOriginX As Double
        Dim graphOriginY As Double

        If m_XAxis.Logarithmic Then
            graphOriginX = Math.Log10(m_XAxis.Origin)
        Else
            graphOriginX = m_XAxis.Origin
        End If

        If m_YAxis.Logarithmic Then
            graphOriginY = Math.Log10(m_YAxis.Origin)
        Else
            graphOriginY = m_YAxis.Origin
        End If

        If (Orientation = XYGraphOrientation.Up) Then
            graphCoord = New PointF((screenPoint.X - m_gridRect.Left) / m_XAxis.Ratio + graphOriginX, _
                                    (m_gridRect.Bottom - screenPoint.Y) / m_YAxis.Ratio + graphOriginY)

        ElseIf (Orientation = XYGraphOrientation.Down) Then
            graphCoord = New PointF((m_gridRect.Right - screenPoint.X) / m_XAxis.Ratio + graphOriginX, _
                                    (screenPoint.Y - m_gridRect.Top) / m_YAxis.Ratio + graphOriginY)

        ElseIf (Orientation = XYGraphOrientation.Left) Then
            graphCoord = New PointF((m_gridRect.Bottom - screenPoint.Y) / m_XAxis.Ratio + graphOriginX, _
                                    (m_gridRect.Right - screenPoint.X) / m_YAxis.Ratio + graphOriginY)
        Else
            graphCoord = New PointF((screenPoint.Y - m_gridRect.Top) / m_XAxis.Ratio + graphOriginX, _
                                    (screenPoint.X - m_gridRect.Left) / m_YAxis.Ratio + graphOriginY)
        End If
        ' Adjust for log scale.
        If (m_XAxis.Logarithmic) Then
            graphCoord = New PointF(CType(Math.Pow(10, graphCoord.X), Single), graphCoord.Y)
        End If
        If (m_YAxis.Logarithmic) Then
            graphCoord = New PointF(graphCoord.X, CType(Math.Pow(10, graphCoord.Y), Single))
        End If
        Return graphCoord
    End Function

    Private Sub WXYGraph_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' F1 opens context help only when WidgetManagement allows it; otherwise the key falls
        ' through to the marker commands below, none of which handles F1.
        If (e.KeyData = Keys.F1 AndAlso WidgetManagement.ShowContextHelpOnF1) Then
            WidgetSharedLibrary.ShowContextHelp(Me, WidgetName)
        Else

            Dim index As Integer
            If e.KeyCode = Keys.Space Or e.KeyCode = Keys.Return Then

                ' Space or Enter with marker 1 or 2 selected moves that marker to the next trace,
                ' wrapping after the last, and onto that trace's first point or the axis origins.
                ' With row 3 selected, it toggles Delta and Ratio.
                Select Case m_selectedMarker
                    Case 0
                        'Draw nothing
                    Case 1
                        ' Redraw marker 1
                        If m_Marker1Trace < m_traces.Count Then
                            m_Marker1Trace += 1
                        Else
                            m_Marker1Trace = 1
                        End If
                        ' FirstPointOrOrigin runs once per coordinate, and each Internal setter
                        ' logs its own MARKER1 MOVED event.
                        InternalMarker1X = FirstPointOrOrigin(m_Marker1Trace).X
                        InternalMarker1Y = FirstPointOrOrigin(m_Marker1Trace).Y
                        Invalidate()
                    Case 2
                        ' Redraw marker 2
                        If m_Marker2Trace < m_traces.Count Then
                            m_Marker2Trace += 1
                        Else
                            m_Marker2Trace = 1
                        End If
                        InternalMarker2X = FirstPointOrOrigin(m_Marker2Trace).X
                        InternalMarker2Y = FirstPointOrOrigin(m_Marker2Trace).Y
                        Invalidate()
                    Case 3
                        ' Change marker delta/ratio style.
                        If (m_Marker = XYGraphGraphMarker.Delta) Then
                            m_Marker = XYGraphGraphMarker.Ratio
                            Invalidate()
                        Else
                            m_Marker = XYGraphGraphMarker.Delta
                            Invalidate()
                        End If
                End Select

            ElseIf e.KeyCode = Keys.Home Then
                ' Home returns the selected marker to its trace's first point.
                Select Case m_selectedMarker
                    Case 0
                        'Draw nothing
                    Case 1
                        ' Redraw marker 1
                        If m_traces(m_Marker1Trace - 1).ValidPoints > 0 Then
                            InternalMarker1X = m_traces(m_Marker1Trace - 1).Values(0).X
                            InternalMarker1Y = m_traces(m_Marker1Trace - 1).Values(0).Y
                        Else
                            'If no valid points are present to move the cursor to move it to origin.
                            InternalMarker1X = m_XAxis.Origin
                            InternalMarker1Y = m_YAxis.Origin
                        End If

                    Case 2
                        ' Redraw marker 2
                        If m_traces(m_Marker2Trace - 1).ValidPoints > 0 Then
                            InternalMarker2X = m_traces(m_Marker2Trace - 1).Values(0).X
                            InternalMarker2Y = m_traces(m_Marker2Trace - 1).Values(0).Y
                        Else
                            'If no valid points are present to move the cursor to move it to origin.
                            InternalMarker2X = m_XAxis.Origin
                            InternalMarker2Y = m_YAxis.Origin
                        End If
                End Select
                ' The repaint happens for every selection, including 0 and 3, where nothing moved.
                Invalidate(System.Drawing.Rectangle.Union(m_gridRect, m_markerRect))

            ElseIf e.KeyCode = Keys.Left Or e.KeyCode = Keys.Down Then
                'Decrement the cursor
                Select Case m_selectedMarker
                    Case 0
                        'Draw nothing
                    Case 1
                        ' Redraw marker 1
                        index = ClosestTraceIndex(1)
                        If index > 0 Then
                            InternalMarker1X = m_traces(m_Marker1Trace - 1).Values(index - 1).X
                            InternalMarker1Y = m_traces(m_Marker1Trace - 1).Values(index - 1).Y
                            Invalidate(System.Drawing.Rectangle.Union(m_gridRect, m_markerRect))
                        End If

                    Case 2
                        ' Redraw marker 2
                        index = ClosestTraceIndex(2)
                        If index > 0 Then
                            InternalMarker2X = m_traces(m_Marker2Trace - 1).Values(index - 1).X
                            InternalMarker2Y = m_traces(m_Marker2Trace - 1).Values(index - 1).Y
                            Invalidate(System.Drawing.Rectangle.Union(m_gridRect, m_markerRect))
                        End If
                End Select
            ElseIf e.KeyCode = Keys.Right Or e.KeyCode = Keys.Up Then

                'Increment the cursor
                Select Case m_selectedMarker
                    Case 0
                        'Draw nothing
                    Case 1
                        ' Redraw marker 1
                        index = ClosestTraceIndex(1)
                        ' Right or Up moves the marker to the next point, unless the nearest point
                        ' is already the last one.
                        If index < m_traces(m_Marker1Trace - 1).ValidPoints - 1 Then
                            InternalMarker1X = m_traces(m_Marker1Trace - 1).Values(index + 1).X
                            InternalMarker1Y = m_traces(m_Marker1Trace - 1).Values(index + 1).Y
                            Invalidate(System.Drawing.Rectangle.Union(m_gridRect, m_markerRect))
                        End If

                    Case 2
                        ' Redraw marker 2
                        index = ClosestTraceIndex(2)
                        If index < m_traces(m_Marker2Trace - 1).ValidPoints - 1 Then
                            InternalMarker2X = m_traces(m_Marker2Trace - 1).Values(index + 1).X
                            InternalMarker2Y = m_traces(m_Marker2Trace - 1).Values(index + 1).Y
                            Invalidate(System.Drawing.Rectangle.Union(m_gridRect, m_markerRect))
                        End If
                End Select
            End If


        End If

    End Sub


#End Region

    ''' <summary>
    ''' A new Digits value on either axis changes a number band's size, so the layout is rebuilt;
    ''' this runs on every accepted Digits set, even an unchanged value.
    ''' </summary>
    Sub DigitsChanged() Handles m_XAxis.DigitsChanged, m_YAxis.DigitsChanged
        CreateRectangles()
    End Sub

    ''' <summary>
    ''' Arrow keys and Home normally move focus between controls; returning True delivers them to
    ''' the KeyDown handler so they move markers.
    ''' </summary>
    Protected Overrides Function IsInputKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        If keyData = Keys.Right OrElse keyData = Keys.Left OrElse keyData = Keys.Up OrElse keyData = Keys.Down OrElse keyData = Keys.Home Then
            Return True
        Else
            Return MyBase.IsInputKey(keyData)
        End If
    End Function

    Private Sub WXYGraph_MouseClick(sender As Object, e As MouseEventArgs) Handles Me.MouseClick
        ' Clicks inside the grid move a marker onto the nearest visible point of its trace: a left
        ' click moves the nearer marker, a right click the farther one.
        If (m_gridRect.Contains(e.Location)) Then
            ' Move the closest marker.
            If (e.Button = Windows.Forms.MouseButtons.Left OrElse e.Button = Windows.Forms.MouseButtons.Right) Then
                ' Find the closest point.
                Dim chosenMarker As Integer = ChooseMarker(e.Location, (e.Button = Windows.Forms.MouseButtons.Left))
                Dim tracePoint As PointF = ClosestTracePoint(e.Location, chosenMarker)

                If (chosenMarker = 1) Then
                    ' The fields are set directly and the event is logged once, unlike the
                    ' keyboard path, which logs once per coordinate.
                    m_Marker1X = tracePoint.X
                    m_Marker1Y = tracePoint.Y
                    RaiseHTBEvent(Marker1MovedEvent, "MARKER1 MOVED")
                Else
                    m_Marker2X = tracePoint.X
                    m_Marker2Y = tracePoint.Y
                    RaiseHTBEvent(Marker2MovedEvent, "MARKER2 MOVED")
                End If
                Invalidate()
            End If
        ElseIf (m_markerRect.Contains(e.Location)) Then
            ' Only clicks on the button part of a readout row, from 2 pixels in to six characters
            ' wide, do anything; clicks on the X and Y text are ignored.
            If (e.Location.X > m_markerRect.X + 2) Then
                If (e.Location.X < m_markerRect.X + 2 + m_fontWidth * 6) Then
                    ' A right click here opens context help if enabled, before any mode handling.
                    If e.Button = Windows.Forms.MouseButtons.Right AndAlso WidgetManagement.ShowContextHelpOnRightClick Then
                        WidgetSharedLibrary.ShowContextHelp(Me, WidgetName)
                    ElseIf (Marker = XYGraphGraphMarker.One) Then
                        ' Each button click selects its row, advances that marker to the next
                        ' trace with wrap to trace 1, and places it on that trace's first point or
                        ' the axis origins; no MARKER MOVED event is logged for this.
                        If (m_marker1Rect.Contains(e.Location)) Then
                            ' Change marker 1 trace.
                            m_selectedMarker = 1
                            If m_Marker1Trace < m_traces.Count Then
                                m_Marker1Trace += 1
                            Else
                                m_Marker1Trace = 1
                            End If
                            m_Marker1X = FirstPointOrOrigin(m_Marker1Trace).X
                            m_Marker1Y = FirstPointOrOrigin(m_Marker1Trace).Y
                            Invalidate()
                        End If
                    ElseIf (Marker = XYGraphGraphMarker.Two) Then
                        If (m_marker1Rect.Contains(e.Location)) Then
                            ' Change marker 1 trace.
                            m_selectedMarker = 1
                            If m_Marker1Trace < m_traces.Count Then
                                m_Marker1Trace += 1
                            Else
                                m_Marker1Trace = 1
                            End If
                            m_Marker1X = FirstPointOrOrigin(m_Marker1Trace).X
                            m_Marker1Y = FirstPointOrOrigin(m_Marker1Trace).Y
                            Invalidate()
                        ElseIf m_marker2Rect.Contains(e.Location) Then
                            ' Change marker 2 trace.
                            m_selectedMarker = 2
                            If m_Marker2Trace < m_traces.Count Then
                                m_Marker2Trace += 1
                            Else
                                m_Marker2Trace = 1
                            End If
                            m_Marker2X = FirstPointOrOrigin(m_Marker2Trace).X
                            m_Marker2Y = FirstPointOrOrigin(m_Marker2Trace).Y
                            Invalidate()
                        End If
                    ElseIf (Marker = XYGraphGraphMarker.Delta) Then
                        If (m_marker1Rect.Contains(e.Location)) Then
                            ' Change marker 1 trace.
                            m_selectedMarker = 1
                            If m_Marker1Trace < m_traces.Count Then
                                m_Marker1Trace += 1
                            Else
                                m_Marker1Trace = 1

                            End If
                            m_Marker1X = FirstPointOrOrigin(m_Marker1Trace).X
                            m_Marker1Y = FirstPointOrOrigin(m_Marker1Trace).Y
                            Invalidate()
                        ElseIf m_marker2Rect.Contains(e.Location) Then
                            ' Change marker 2 trace.
                            m_selectedMarker = 2
                            If m_Marker2Trace < m_traces.Count Then
                                m_Marker2Trace += 1
                            Else
                                m_Marker2Trace = 1
                            End If
                            m_Marker2X = FirstPointOrOrigin(m_Marker2Trace).X
                            m_Marker2Y = FirstPointOrOrigin(m_Marker2Trace).Y
                            Invalidate()
                        ElseIf m_marker3Rect.Contains(e.Location) Then
                            ' Change marker delta or ratio.
                            m_selectedMarker = 3
                            ' Clicking the third row switches Delta to Ratio here, and Ratio back
                            ' to Delta in the branch below.
                            m_Marker = XYGraphGraphMarker.Ratio
                            Invalidate()
                        End If
                    ElseIf (Marker = XYGraphGraphMarker.Ratio) Then
                        If (m_marker1Rect.Contains(e.Location)) Then
                            ' Change marker 1 trace.
                            m_selectedMarker = 1
                            If m_Marker1Trace < m_traces.Count Then
                                m_Marker1Trace += 1
                            Else
                                m_Marker1Trace = 1
                            End If
                            ' Invalidate only queues a repaint, so calling it before the
                            ' coordinates change still paints the new position.
                            Invalidate()
                            m_Marker1X = FirstPointOrOrigin(m_Marker1Trace).X
                            m_Marker1Y = FirstPointOrOrigin(m_Marker1Trace).Y
                        ElseIf m_marker2Rect.Contains(e.Location) Then
                            ' Change marker 2 trace. 
                            m_selectedMarker = 2
                            If m_Marker2Trace < m_traces.Count Then
                                m_Marker2Trace += 1
                            Else
                                m_Marker2Trace = 1
                            End If
                            m_Marker2X = FirstPointOrOrigin(m_Marker2Trace).X
                            m_Marker2Y = FirstPointOrOrigin(m_Marker2Trace).Y
                            Invalidate()
                        ElseIf (m_marker3Rect.Contains(e.Location)) Then
                            ' Change marker delta or ratio.
                            m_selectedMarker = 3
                            m_Marker = XYGraphGraphMarker.Delta
                            Invalidate()
                        End If
                    End If
                End If
            End If

        Else
            ' Outside the grid and the readout, a right click only opens context help, and only
            ' when enabled.
            If e.Button = Windows.Forms.MouseButtons.Right Then
                If (WidgetManagement.ShowContextHelpOnRightClick) Then
                    WidgetSharedLibrary.ShowContextHelp(Me, WidgetName)
                End If
            End If
        End If
    End Sub


#Region "Resizing the Control"
    ''' <summary>
    ''' Every size change recomputes the layout, which also hands each axis its new length.
    ''' </summary>
    Private Sub WXYGraph_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Resize
        CreateRectangles()
    End Sub

    ''' <summary>
    ''' Lays the control out from the edges in: trace labels on top, the marker readout at the
    ''' bottom, then the axis labels, the axis numbers and the tick bands around the grid. The
    ''' horizontal axis is X in Up and Down orientation and Y in Left and Right. Each axis's
    ''' Size.Y is its grid length plus its two tick bands, which UpdateRatio takes off again.
    ''' </summary>
    Private Sub CreateRectangles()
        ' hAxis runs along the bottom edge and vAxis up the left edge; X is horizontal only in Up
        ' and Down.
        Dim hAxis As XYGraphAxis = m_YAxis
        Dim vAxis As XYGraphAxis = m_XAxis
        If m_horizontal Then
            hAxis = m_XAxis
            vAxis = m_YAxis
        End If
        m_fullRect = ClientRectangle
        ' inner is the client area less m_padding on each side.
        Dim inner As Rectangle = Rectangle.Inflate(m_fullRect, -m_padding, -m_padding)

        ' Trace labels: as many to a row as the widest fits, and a row more where DrawTraceLabels'
        ' rounded labels per row would not hold them all.
        Dim labelWidth As Integer = 1
        m_traceLabels = 0
        For Each t As XYGraphTrace In m_traces
            If Not String.IsNullOrEmpty(t.TraceLabel) AndAlso t.TraceVisible Then
                m_traceLabels += 1
                ' A label cell needs the text width plus 10 pixels of margin; the widest label
                ' decides the column count.
                labelWidth = Math.Max(labelWidth, TextRenderer.MeasureText(t.TraceLabel, m_LabelFont).Width + 10)
            End If
        Next
        ' Starts with the row count needed if as many labels fit per row as the widest allows. The
        ' loop then adds rows until DrawTraceLabels' rounded labels per row, times rows, covers
        ' every label. Example: 5 labels with 3 per row gives 2 rows; 5 / 2 rounds to 2 and 4 < 5,
        ' so a third row is added, and 5 / 3 rounds to 2 with 6 >= 5. No labels gives 0 rows and a
        ' zero-height band.
        m_traceLines = Math.Ceiling(m_traceLabels / Math.Max(1, inner.Width \ labelWidth))
        While m_traceLines > 0 AndAlso CInt(m_traceLabels / m_traceLines) * m_traceLines < m_traceLabels
            m_traceLines += 1
        End While
        m_traceLabelRect = New Rectangle(inner.Left, inner.Top, inner.Width, CInt(m_traceLines * FontHeight * 1.5))

        ' Marker readout: one row for One, two for Two, three for Delta and Ratio.
        Dim rowHeight As Integer = m_textBoxHeight + 2 * m_padding
        ' None to Ratio are 0 to 4, so the row count is 0, 1, 2, 3 or 3.
        Dim rows As Integer = Math.Min(CInt(m_Marker), 3)
        ' The readout band sits on the bottom of inner; with no markers it has zero height there.
        m_markerRect = New Rectangle(inner.Left, inner.Bottom - rows * rowHeight, inner.Width, rows * rowHeight)
        m_marker1Rect = New Rectangle(inner.Left, m_markerRect.Top, inner.Width, rowHeight)
        m_marker2Rect = New Rectangle(inner.Left, m_markerRect.Top + rowHeight, inner.Width, rowHeight)
        ' All three row rectangles are always computed; rows past the mode's count fall outside
        ' m_markerRect, which gates click handling.
        m_marker3Rect = New Rectangle(inner.Left, m_markerRect.Top + 2 * rowHeight, inner.Width, rowHeight)

        ' Axis labels, numbers (Digits characters wide) and tick bands. Half a font height is
        ' kept free above and to the right for the numbers at the grid's ends.
        Dim lw As Integer = 0
        ' A title band exists only when that axis has a title: lw beside the grid for the vertical
        ' axis, bh under it for the horizontal one.
        If vAxis.AxisLabel.Length > 0 Then
            lw = m_textBoxHeight
        End If
        Dim bh As Integer = 0
        If hAxis.AxisLabel.Length > 0 Then
            bh = m_textBoxHeight
        End If
        Dim aw As Integer = 0
        ' Number bands are Digits characters plus padding: aw wide on the left, and ah high at the
        ' bottom, since bottom numbers are drawn rotated.
        If vAxis.ShowNumbering Then
            aw = vAxis.Digits * m_fontWidth + 2 * m_padding
        End If
        Dim ah As Integer = 0
        If hAxis.ShowNumbering Then
            ah = hAxis.Digits * m_fontWidth + 2 * m_padding
        End If
        ' tw is the width of the left and right tick bands and th the height of the top and bottom
        ' bands; each is 0 or 6.
        Dim tw As Integer = hAxis.TickHeight
        Dim th As Integer = vAxis.TickHeight
        ' The grid is whatever remains after the bands. Example: client 400 by 300, characters 7
        ' pixels wide and 12 high, Digits 3, ticks on, no titles, labels or markers. Then aw and
        ' ah are 25, and the grid spans 33 to 386 across and 16 to 265 down.
        m_gridRect = Rectangle.FromLTRB(inner.Left + lw + aw + tw, m_traceLabelRect.Bottom + m_padding + FontHeight \ 2 + th, _
                                        inner.Right - tw - FontHeight \ 2, m_markerRect.Top - m_padding - bh - ah - th)
        m_leftTickBarRect = New Rectangle(m_gridRect.Left - tw, m_gridRect.Top, tw, m_gridRect.Height)
        m_rightTickBarRect = New Rectangle(m_gridRect.Right, m_gridRect.Top, tw, m_gridRect.Height)
        m_topTickBarRect = New Rectangle(m_gridRect.Left, m_gridRect.Top - th, m_gridRect.Width, th)
        m_bottomTickBarRect = New Rectangle(m_gridRect.Left, m_gridRect.Bottom, m_gridRect.Width, th)
        ' The left number band also spans the end tick bands, so labels centred on the grid's top
        ' and bottom ticks still fit.
        m_leftAxisRect = Rectangle.FromLTRB(inner.Left + lw, m_topTickBarRect.Top, m_leftTickBarRect.Left, m_bottomTickBarRect.Bottom)
        m_bottomAxisRect = Rectangle.FromLTRB(m_leftTickBarRect.Left, m_bottomTickBarRect.Bottom, m_rightTickBarRect.Right, m_bottomTickBarRect.Bottom + ah)
        m_leftLabelRect = New Rectangle(inner.Left, m_gridRect.Top, lw, m_gridRect.Height)
        m_bottomLabelRect = New Rectangle(m_gridRect.Left, m_bottomAxisRect.Bottom, m_gridRect.Width, bh)
        ' m_dataRect covers the numbers, tick bands and grid; Origin, Range and the tick settings
        ' invalidate only this area.
        m_dataRect = Rectangle.FromLTRB(m_leftAxisRect.Left, m_leftAxisRect.Top, m_bottomAxisRect.Right, m_bottomAxisRect.Bottom)

        ' Setting Size makes each axis recompute its ratio, auto spacing and ticks, so this must
        ' come after m_gridRect is final. In the example above, X gets length 353 + 12 = 365, and
        ' UpdateRatio removes the 12 again.
        hAxis.Size = New Point(m_gridRect.Height, m_gridRect.Width + 2 * tw)
        vAxis.Size = New Point(m_gridRect.Width, m_gridRect.Height + 2 * th)
        Invalidate()
    End Sub

    ''' <summary>
    ''' All marker-move notifications go through here to WidgetManagement.BPW_log_event, with their
    ''' number and name.
    ''' </summary>
    Private Sub RaiseHTBEvent(eventNum As Short, eventName As String)
        WidgetManagement.BPW_log_event(Me, eventNum, eventName)
    End Sub

#End Region

    ''' <summary>
    ''' Keeps the control's Name in step with its designer site: a non-empty site name wins when
    ''' read, and a set writes both.
    ''' </summary>
    <Browsable(False)> _
    Overloads Property Name() As String
        Get
            If Site IsNot Nothing AndAlso Not String.IsNullOrEmpty(Site.Name) Then
                MyBase.Name = Site.Name
            End If
            Return MyBase.Name
        End Get
        Set(value As String)
            MyBase.Name = value
            If Site IsNot Nothing Then
                Site.Name = value
            End If
        End Set
    End Property

    'XYGraphAxis class represents the vertical and horizontal axis of the XYGraph widget
    Friend Class XYGraphAxis
        ''' <summary>
        ''' Target spacing in pixels between major ticks when AutoTick picks the spacing.
        ''' </summary>
        Private Const MAJOR_TICK_PIXEL_SPACING As Integer = 40

        Public Event DigitsChanged()

        ''' <summary>
        ''' Set by the graph's XData or YData on the first autoscaled array; once it is set, later
        ''' arrays only widen the span.
        ''' </summary>
        Public AutoScaleInitialized As Boolean
        Private m_AutoScale As Boolean = False
        Private m_autoTick As Boolean = True
        ''' <summary>
        ''' Plain fields. Changing them here rebuilds neither ticks nor layout, so the graph's
        ''' properties follow up with CreateRectangles or Invalidate.
        ''' </summary>
        Public AxisLabel As String = String.Empty
        Public LogTicks As Short = 4
        ''' <summary>
        ''' Characters reserved for a tick label; UpdateChosenFormat sets it to the widest label it
        ''' expects at the axis ends.
        ''' </summary>
        Private m_digits As Int32 = 3
        Private m_logarithmic As Boolean = False
        Private m_minorTickCount As Short = 1
        ''' <summary>
        ''' NumberFormat is what was requested; m_chosenFormat is what labels use, and the two are
        ''' the same except when the request is Auto.
        ''' </summary>
        Private m_numberFormat As XYGraphNumberFormat = XYGraphNumberFormat.Auto
        Private m_chosenFormat As XYGraphNumberFormat = XYGraphNumberFormat.Fixed
        ''' <summary>
        ''' ln 10, so Exp(x * M_LN10) equals 10^x.
        ''' </summary>
        Private Const M_LN10 As Double = 2.302585092994046
        Private m_origin As Double = 0
        ''' <summary>
        ''' Format string DecimalPoints uses to format the spacing; UpdateDecimalPlaces replaces
        ''' this starting pattern on the first Range set.
        ''' </summary>
        Private m_decimalPlaces As String = "0.00"
        ''' <summary>
        ''' Span of the axis in units, or in decades on a log axis; it starts at 1, so the ratio is
        ''' finite before any Range is set.
        ''' </summary>
        Private m_range As Double = 1
        Public ShowNumbering As Boolean = True
        Public ShowTicks As Boolean = True
        Private m_tickOrigin As Double = 0
        Private m_tickSpacing As Double = 1
        ''' <summary>
        ''' Set by CreateRectangles: X is the size across the axis, Y the length along it including
        ''' both tick bands.
        ''' </summary>
        Private m_Size As Point
        Private m_tickHeight As Integer
        ''' <summary>
        ''' Pixels per unit, or per decade on a log axis.
        ''' </summary>
        Private m_ratio As Double
        Private m_majorTicks() As Double
        Private m_minorTicks() As Double
        ''' <summary>
        ''' Power of ten of the finest digit a label needs, from CalcResExp; FormatToStringLen
        ''' rounds to it.
        ''' </summary>
        Private m_resExp As Integer

        ' Property
        Public Overloads Property AutoScale() As Boolean
            Get
                Return m_AutoScale
            End Get
            Set(ByVal Value As Boolean)
                m_AutoScale = Value
            End Set
        End Property

        Public Overloads Property AutoTick() As Boolean
            Get
                Return m_autoTick
            End Get
            Set(ByVal Value As Boolean)
                m_autoTick = Value
                ' Turning AutoTick on recomputes the spacing at once; turning it off keeps the
                ' last spacing.
                If Value = True Then CalculateAutoTick()
                UpdateTicks()
            End Set
        End Property

        Public Overloads Property Digits() As Integer
            Get
                Return m_digits
            End Get
            Set(ByVal Value As Integer)

                ' Values below 3 are ignored and raise nothing, so three characters is the
                ' smallest width; an accepted value raises DigitsChanged even if it is unchanged.
                If (Value >= 3) Then
                    m_digits = Value
                    RaiseEvent DigitsChanged()
                End If
            End Set
        End Property

        Public Overloads Property Logarithmic() As Boolean
            Get
                Return m_logarithmic
            End Get
            Set(ByVal Value As Boolean)
                m_logarithmic = Value
                If Value = True Then

                    ' Don't let the origin be set to something illegal.
                    m_tickSpacing = 1
                    If (m_origin <= 0) Then m_origin = 1
                End If
                ' The tick origin resets whether the axis turns log or linear.
                m_tickOrigin = 0
                ' The ratio, spacing, format and ticks are rebuilt as a new range rebuilds them.
                Range = m_range
            End Set
        End Property

        Public Overloads Property MinorTicks() As Short
            Get
                Return m_minorTickCount
            End Get
            Set(ByVal Value As Short)
                m_minorTickCount = Value
                UpdateTicks()
            End Set
        End Property

        Public Overloads Property NumberFormat() As XYGraphNumberFormat
            Get
                Return m_numberFormat
            End Get
            Set(ByVal Value As XYGraphNumberFormat)
                m_numberFormat = Value
                UpdateTicks()
            End Set
        End Property

        ''' <summary>
        ''' Format actually used for labels; set by the graph's NumberFormat and by
        ''' UpdateChosenFormat.
        ''' </summary>
        Public Overloads Property ChosenFormat() As XYGraphNumberFormat
            Get
                Return m_chosenFormat
            End Get
            Set(ByVal Value As XYGraphNumberFormat)
                m_chosenFormat = Value
            End Set
        End Property

        ''' <summary>
        ''' Estimates the labels at the two ends of the axis, pushed outward by a margin, then
        ''' either picks the best-fitting format (Auto) or measures the chosen one, and sets Digits
        ''' to the wider end. The linear margin is tickInc * (-2) ^ 2, four spacings: origin 0,
        ''' range 10, spacing 1 checks -4 and 14. Log axes take Origin * 10^Range and push each end
        ''' 20% out: origin 1, range 3 checks 0.8 and 1200.
        ''' </summary>
        Public Sub UpdateChosenFormat()
            ' ResExp must be current first, because FormatToStringLen rounds to it.
            CalcResExp()
            Dim leftCoord As Double
            Dim rightCoord As Double
            leftCoord = Origin
            rightCoord = Origin + Range
            If Logarithmic Then
                rightCoord = Origin * Math.Exp(Range * M_LN10)
                If Range < 0 Then
                    rightCoord = rightCoord * 0.8
                    leftCoord = leftCoord * 1.2
                Else
                    rightCoord = rightCoord * 1.2
                    leftCoord = leftCoord * 0.8
                End If
            Else
                'Vertical or Horizontal (Cartesian)
                Dim margin As Double
                Dim tickInc As Double
                tickInc = TickSpacing
                If Range < 0 Then tickInc = -tickInc
                margin = tickInc * (-2) ^ 2
                rightCoord = leftCoord + Range + margin
                leftCoord = leftCoord - margin
            End If

            ' FindBestFitFormat also sets Digits itself.
            If NumberFormat = XYGraphNumberFormat.Auto Then
                ChosenFormat = FindBestFitFormat(leftCoord, rightCoord, False, DecimalPoints(TickSpacing))
            Else
                Dim leftWidth, rightWidth As Integer
                leftWidth = FormatToStringLen(leftCoord, ChosenFormat, DecimalPoints(TickSpacing))
                rightWidth = FormatToStringLen(rightCoord, ChosenFormat, DecimalPoints(TickSpacing))
                If rightWidth > leftWidth Then
                    leftWidth = rightWidth
                End If
                ' Set through the property, so widths under 3 are ignored and accepted ones raise
                ' DigitsChanged.
                Digits = leftWidth
            End If
        End Sub

        ''' <summary>
        ''' Counts the digits after the point when the spacing is formatted with m_decimalPlaces,
        ''' only on a linear axis and for values below 1; otherwise the result is 0. Spacing 0.05
        ''' gives pattern N2 and text 0.05, so 2.
        ''' </summary>
        Private Function DecimalPoints(ByVal x As Double) As Integer
            Dim s As String = x.ToString(m_decimalPlaces, Globalization.CultureInfo.InvariantCulture)
            If Not Logarithmic AndAlso s.IndexOf("."c) <> -1 AndAlso x < 1 Then
                Return s.Length - 1 - s.IndexOf("."c)
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Tries each format from 1 through Scientific, that is Fixed, Engineering and Scientific,
        ''' measuring the wider of both ends. It keeps the first with the smallest width, so ties
        ''' keep the earlier format. Digits is set to the winning width.
        ''' </summary>
        Public Function FindBestFitFormat(ByVal left As Double, ByVal right As Double, ByVal logFlag As Boolean, ByVal decimalPlaces As Integer) As XYGraphNumberFormat
            ' Find maximum output string lengths for format % and 3 and then determine which format is smaller and use
            ' that format as chosen format
            Dim bestFit As Integer = 0
            Dim bestFitWidth As Integer = 1000
            Dim leftWidth As Integer
            Dim rightWidth As Integer

            For i As Integer = 1 To XYGraphNumberFormat.Scientific
                leftWidth = FormatToStringLen(left, CType(i, XYGraphNumberFormat), decimalPlaces)
                rightWidth = FormatToStringLen(right, CType(i, XYGraphNumberFormat), decimalPlaces)
                If rightWidth > leftWidth Then
                    leftWidth = rightWidth
                End If
                If leftWidth < bestFitWidth Then
                    bestFitWidth = leftWidth
                    bestFit = i
                End If
            Next
            Digits = bestFitWidth

            Return CType(bestFit, XYGraphNumberFormat)

        End Function

        ''' <summary>
        ''' Counts the characters a label would need instead of formatting it. Numeric formats round
        ''' d to 10^ResExp, count digits from d's decimal exponent down to that resolution, then add
        ''' sign, point and exponent characters per format. Example, Fixed with ResExp 1: 250 has
        ''' exponent 2, so 2 digits plus one trailing zero, 3 in all.
        ''' </summary>
        Public Function FormatToStringLen(ByVal d As Double, ByVal numFormat As XYGraphNumberFormat, ByVal decimalPlaces As Integer) As Integer
            ' Determine the number of characters in the number at the given resolution exponent and
            ' number format.
            Dim ret As Integer = 0
            Dim resolutionExp As Integer = ResExp()



            If numFormat < XYGraphNumberFormat.Minutes Then
                If (Not Logarithmic) Then
                    Dim roundingStep As Double

                    roundingStep = Math.Exp(CType(resolutionExp, Double) * M_LN10)
                    d = Math.Floor(d / roundingStep + 0.5) * roundingStep
                End If
                ' Zero counts as a single character.
                If (d = 0) Then
                    Return 1
                End If
                If (d < 0) Then
                    ret += 1
                    d = -d
                End If

                Dim exponent As Integer
                Dim sigFigs As Integer

                ' Convert.ToInt32 rounds log10 to the nearest integer, half to even, so 250 gives
                ' 2 and 400 gives 3.
                exponent = System.Convert.ToInt32(System.Math.Log10(d) + 400.000000000001 - 400)
                ' On a log axis the resolution is the value's own exponent, so one significant
                ' digit is counted.
                If (Logarithmic = True) Then
                    resolutionExp = exponent
                End If
                sigFigs = exponent - resolutionExp + 1
                ret += sigFigs
                ' Based on the resolution and number format, add the number of
                ' optional characters to the  string length
                Select Case numFormat
                    Case XYGraphNumberFormat.Fixed
                        ' Fixed adds a decimal point when the resolution is fractional, leading
                        ' zeros for values whose exponent is below -1, and trailing zeros when the
                        ' resolution is above units.
                        If (resolutionExp < 0) Then ret += 1
                        If exponent < -1 Then
                            ret -= (exponent + 1)
                        ElseIf (resolutionExp > 0) Then
                            ret += resolutionExp
                        End If
                        'CR7660 - Set a limit on the length of the fixed format
                        If ret > 17 Then
                            ret = 17
                        End If
                    Case XYGraphNumberFormat.Scientific
                        ret += 2    ' +\- sign and E
                        If (sigFigs > 1) Then ret += 1 ' decimal point
                        If (exponent < 0) Then ret += 1 ' sign
                        If (exponent > 9 OrElse exponent < -9) Then ret += 1 ' Extra number
                        If (exponent > 99 OrElse exponent < -99) Then ret += 1 ' Extra number
                    Case XYGraphNumberFormat.Engineering
                        ' Engineering returns -1 beyond the prefix range; a log axis counts a
                        ' fixed 4.
                        If (exponent < -18 OrElse exponent > 20) Then Return -1
                        If Logarithmic Then
                            ret = 4
                        Else
                            Dim i As Integer = exponent Mod 3
                            If (i < 0) Then
                                i += 3
                                i += 1
                            End If
                            If (sigFigs < i) Then
                                ret += (i - sigFigs)
                            ElseIf (sigFigs > i) Then
                                ret += 1
                            End If
                            ret += 1
                        End If
                End Select
            Else
                ' A time format (Minutes and after): the length of its text
                ret = FormatToString(d, numFormat, decimalPlaces).Length
            End If
            Return ret
        End Function

        Public Function FormatToString(ByVal d As Double, ByVal numFormat As XYGraphNumberFormat, ByVal decimalPlaces As Integer) As String
            Dim neg As Boolean
            Dim ret As String

            Select Case numFormat
                Case XYGraphNumberFormat.Fixed
                    ' Fixed: the sign is read from the formatted text and the digits from the
                    ' absolute value with leading zeros trimmed, so 0.5 at 2 decimals prints as
                    ' .50 and -1.25 as -1.25.
                    neg = d.ToString("F" & decimalPlaces.ToString).StartsWith("-")
                    ret = Math.Abs(d).ToString("F" & decimalPlaces.ToString()).TrimStart("0"c)

                    If neg Then
                        ret = "-" & ret
                    End If
                    Return ret
                Case XYGraphNumberFormat.Scientific
                    Dim s As String

                    ' Scientific: the E format's text is rebuilt with a plain exponent, dropping
                    ' the plus sign and leading zeros. So 1234 at 2 decimals gives 1.23E+003,
                    ' printed as 1.23E3, and 0.0123 gives 1.23E-2.
                    s = d.ToString("E" & decimalPlaces.ToString())
                    Dim i As Integer = s.IndexOf(("E"c))
                    Dim exponent As Integer = System.Convert.ToInt32(s.Substring((i + 1)))
                    Dim sig As String = s.Substring(0, i + 1)
                    ret = sig & exponent.ToString()
                    Return ret
                Case XYGraphNumberFormat.Engineering
                    Return ToEngineeringString(d, decimalPlaces)
                Case XYGraphNumberFormat.Minutes
                    Dim span As System.TimeSpan
                    ' Time formats treat d as seconds. Minutes prints whole minutes and seconds,
                    ' so 125 gives 2:05; Hours gives 3725 as 1:02:05; Days gives 90061 as
                    ' 1:01:01:01.
                    span = System.TimeSpan.FromSeconds(d)
                    Return CInt(Math.Floor(span.TotalMinutes)).ToString & ":" & span.Seconds.ToString("00")
                Case XYGraphNumberFormat.Hours
                    Dim span As System.TimeSpan
                    span = System.TimeSpan.FromSeconds(d)
                    Return CInt(Math.Floor(span.TotalHours)).ToString & ":" & span.Minutes.ToString("00") & ":" & span.Seconds.ToString("00")
                Case XYGraphNumberFormat.Days
                    Dim span As System.TimeSpan
                    span = System.TimeSpan.FromSeconds(d)
                    Return CInt(Math.Floor(span.TotalDays)).ToString & ":" & span.Hours.ToString("00") & ":" & span.Minutes.ToString("00") & ":" & _
                    span.Seconds.ToString("00")
                Case XYGraphNumberFormat.Clock12
                    Dim dte As System.DateTime
                    ' Clock formats add d seconds to the default DateTime, midnight of its first
                    ' day, so only the time of day shows. 3725 gives 1:02:05 with the culture's AM
                    ' designator, or 01:02:05 in Clock24.
                    dte = dte.AddSeconds(d)
                    Return dte.ToString("h:mm:ss tt")
                Case XYGraphNumberFormat.Clock24
                    Dim dte As System.DateTime
                    dte = dte.AddSeconds(d)
                    Return dte.ToString("HH:mm:ss")
            End Select
            Return String.Empty
        End Function

        ''' <summary>
        ''' The label text comes from FormatToString, using the decimal count DecimalPoints finds
        ''' for the tick spacing.
        ''' </summary>
        Public Function GetTickLabel(d As Double, chosenFormat As XYGraphNumberFormat, Optional logFlag As Boolean = False) As String
            Dim tickLabel As String = String.Empty
            Dim tickDecimalPlaces As Integer = DecimalPoints(TickSpacing)
            Dim tickWidth As Integer = FormatToStringLen(d, chosenFormat, tickDecimalPlaces)
            tickLabel = FormatToString(d, chosenFormat, tickDecimalPlaces)
            Return tickLabel
        End Function

        ''' <summary>
        ''' A new origin re-chooses the format and rebuilds the ticks, but not the ratio, which
        ''' depends only on range and length.
        ''' </summary>
        Public Overloads Property Origin() As Double
            Get
                Return m_origin
            End Get
            Set(ByVal Value As Double)
                m_origin = Value

                ' The number format should change since axisOrigin is the smallest value.
                UpdateChosenFormat()
                UpdateTicks()
            End Set
        End Property

        ''' <summary>
        ''' The order matters: the ratio first, then the auto spacing, which needs range and length,
        ''' then the spacing's decimal pattern, then the format, which uses both, and finally the
        ''' ticks.
        ''' </summary>
        Public Overloads Property Range() As Double
            Get
                Return m_range
            End Get
            Set(ByVal Value As Double)
                m_range = Value
                UpdateRatio()
                If (AutoTick) Then
                    CalculateAutoTick()
                End If
                UpdateDecimalPlaces()
                UpdateChosenFormat()
                UpdateTicks()
            End Set
        End Property

        ''' <summary>
        ''' Counts how often the spacing must be multiplied by 10 to reach 1: 0.05 needs two, giving
        ''' N2; a spacing of 1 or more gives F.
        ''' </summary>
        Private Sub UpdateDecimalPlaces()
            Dim value As Double = m_tickSpacing
            Dim count As Integer = 0
            While (value < 1)
                value *= 10
                count += 1
            End While
            If (count > 0) Then
                m_decimalPlaces = "N" & count.ToString
            Else
                m_decimalPlaces = "F"
            End If
        End Sub

        ''' <summary>
        ''' Linear: the range grows by value. Log: the range is in decades, so it becomes log10 of
        ''' value only when that is larger. Linear example: range 3 widened by 2 becomes 5. Each
        ''' change runs the full Range update.
        ''' </summary>
        Public Overloads Sub WidenRange(ByVal value As Double)
            If (Logarithmic) Then
                If (System.Math.Log10(value) > Range) Then
                    Range = System.Math.Log10(value)
                End If
            Else
                Range += value
            End If
        End Sub

        ''' <summary>
        ''' On a log axis m_range counts decades, so the span factor is 10^range: range 3 gives
        ''' 1000, and visible X runs from origin to origin * 1000.
        ''' </summary>
        Public Function GetRange() As Double
            If (Logarithmic) Then
                Return Math.Pow(10, m_range)
            End If
            Return m_range
        End Function

        Public Overloads Property TickOrigin() As Double
            Get
                Return m_tickOrigin
            End Get
            Set(ByVal Value As Double)
                ' The tick origin is ignored while the axis is logarithmic.
                If (Not Logarithmic) Then
                    m_tickOrigin = Value
                    UpdateTicks()
                End If
            End Set
        End Property

        Public Overloads Property TickSpacing() As Double
            Get
                Return m_tickSpacing
            End Get
            Set(ByVal Value As Double)
                ' A log axis keeps a spacing of 1. Only the tick lists are rebuilt here;
                ' UpdateDecimalPlaces runs only from the Range setter, so the decimal pattern
                ' follows the next range change.
                If (Not m_logarithmic) Then
                    m_tickSpacing = Value
                Else
                    m_tickSpacing = 1
                End If

                UpdateTicks()
            End Set
        End Property

        Public Overloads Property Size() As Point
            Get
                Return m_Size
            End Get
            Set(ByVal Value As Point)
                ' A new length changes pixels per unit and, with AutoTick, the spacing, and then
                ' the tick lists.
                m_Size = Value
                UpdateRatio()
                If (AutoTick) Then
                    CalculateAutoTick()
                End If
                UpdateTicks()
            End Set
        End Property

        Public Overloads Property TickHeight() As Integer
            Get
                Return m_tickHeight
            End Get
            Set(ByVal Value As Integer)
                ' Subtracted twice from the length in UpdateRatio, once for each end's tick band.
                m_tickHeight = Value
                UpdateRatio()
            End Set
        End Property

        ' Updates
        Private Sub UpdateTicks()
            ' The tick arrays are replaced only after building succeeds; an exception ends at the
            ' empty Catch and leaves the previous arrays in place.
            Try
                If (Me.Logarithmic) Then
                    ' Log: one pass per decade, from one below the origin's decade up to the top
                    ' of the span, scaling the pattern's multipliers by 10^decade. Origin 1, range
                    ' 2, LogTicks 4 runs decades -1 to 2 and gives majors at 0.3, 1, 3, 10, 30,
                    ' 100, 300 and 1000; those beyond the bands are clipped when drawn.
                    Dim expStart As Double = System.Math.Log10(m_origin) - 1
                    Dim expFinish As Double = System.Math.Log10(m_origin * GetRange)
                    Dim majorTickList As New List(Of Double)
                    Dim minorTickList As New List(Of Double)

                    ' An origin of 0 makes expStart negative infinity, and the loop is skipped.
                    While (expStart <= expFinish AndAlso Not Double.IsNegativeInfinity(expStart))

                        Dim fact As Double = 10 ^ expStart
                        For Each tick As Double In GetMajorLogTicks(Me.LogTicks)
                            majorTickList.Add(tick * fact)
                        Next
                        For Each tick As Double In GetMinorLogTicks(Me.LogTicks)
                            minorTickList.Add(tick * fact)
                        Next
                        expStart += 1
                    End While
                    m_majorTicks = majorTickList.ToArray
                    If (m_minorTickCount <> 0) Then
                        m_minorTicks = minorTickList.ToArray
                    End If
                Else
                    Dim majorList As New List(Of Double)(Math.Round(m_Size.Y / m_tickSpacing) + 1)
                    Dim minorList As New List(Of Double)(majorList.Capacity * m_minorTickCount)
                    Dim interval As Double = m_tickSpacing / (m_minorTickCount + 1)
                    Dim ret As Double
                    Dim minorIndex As Integer

                    ' Stepping from the origin's offset makes sure that the spacing between axis
                    ' and points is correct.
                    For datum As Double = ((-m_origin) Mod m_tickSpacing) + (m_tickOrigin Mod m_tickSpacing) To m_range Step m_tickSpacing
                        ret = datum + m_origin
                        majorList.Add(ret)
                        ' Only add minor ticks if we want them.
                        For minorIndex = 1 To m_minorTickCount
                            ' Minor ticks sit below each major in steps of spacing / (count + 1):
                            ' spacing 1 with one minor tick puts it at major - 0.5.
                            minorList.Add(ret - (minorIndex * interval))
                        Next
                    Next
                    m_majorTicks = majorList.ToArray
                    m_minorTicks = minorList.ToArray
                End If
            Catch ex As Exception
            End Try
        End Sub
        ''' <summary>
        ''' Chooses a spacing of 1, 2 or 5 times a power of ten, aiming at one major tick per 40
        ''' pixels; a log axis always gets 1 decade.
        ''' </summary>
        Private Sub CalculateAutoTick()
            If (Logarithmic) Then
                m_tickSpacing = 1
            Else
                ' Range 100 over a 300-pixel axis allows 7.5 ticks, so the raw step is about 13.3.
                Dim newDifference As Double = Math.Abs(m_range) / (m_Size.Y / MAJOR_TICK_PIXEL_SPACING) 'this value right here will never change.
                ' powerOfTen is 10 raised to the digit count of the rounded step, minus one.
                ' Example: 35 gives 10, so the step becomes 3.5 before snapping.
                Dim powerOfTen As Double = 10 ^ (CInt(newDifference).ToString.Length - 1)
                Dim newAutoDifference As Double = newDifference / powerOfTen
                ' count records the power of ten the first loop scales by. Continuing the example,
                ' 13.3 rounds to 13, which has two digits, so powerOfTen is 10 and 1.33 snaps to
                ' 1, giving spacing 10. Range 1 over 400 pixels gives 0.1, which rounds to 0 with
                ' one digit; the loop lifts it to 1 with count 0.1, which snaps to 1, giving
                ' spacing 0.1.
                Dim count As Double = 1


                ' If newAutoDifference is used and in scientific notation is gets messed up by being bigger
                ' or smaller than 1. This works to figure out how many times we need to multiply or divide
                ' newAutoDifference to get it between 1 and 10.

                While newAutoDifference < 1 AndAlso Not Double.IsNegativeInfinity(newAutoDifference)
                    newAutoDifference = newAutoDifference * 10
                    count = count / 10
                End While
                While newAutoDifference > 10 AndAlso Not Double.IsPositiveInfinity(newAutoDifference)
                    newAutoDifference = newAutoDifference / 10
                    newAutoDifference = newAutoDifference * 10
                End While

                'Once the above loop via, each if statement will give a somewhat legible value for newAutoDifference,
                'the smallest being 0.1 and the largest 2 and 5 are pushed about by three to seem more normal.
                If newAutoDifference < 0.5 Then
                    newAutoDifference = 0.1
                ElseIf newAutoDifference > 0.5 AndAlso newAutoDifference < 1.5 Then
                    newAutoDifference = 1
                ElseIf newAutoDifference >= 1.5 AndAlso newAutoDifference < 3.5 Then
                    newAutoDifference = 2
                ElseIf newAutoDifference >= 3.5 AndAlso newAutoDifference < 7.5 Then
                    newAutoDifference = 5
                Else
                    newAutoDifference = 10
                End If
                'Here we change the new tickSpacing to its correct value but we altered it by the count,
                'therefore to calculate the real tickSpacing we have to divide by the count.
                m_tickSpacing = newAutoDifference * powerOfTen * count
            End If
        End Sub
        ''' <summary>
        ''' Pixels per unit on a linear axis; on a log axis Log10 of GetRange is the decade count,
        ''' giving pixels per decade. Length 365 with 6-pixel ticks and range 10 gives (365 - 12) /
        ''' 10 = 35.3.
        ''' </summary>
        Private Sub UpdateRatio()
            If (Me.Logarithmic) Then
                m_ratio = (m_Size.Y - (m_tickHeight * 2)) / Math.Log10(Math.Abs(GetRange))
            Else
                m_ratio = (m_Size.Y - (m_tickHeight * 2)) / Math.Abs(m_range)
            End If
        End Sub

        Public Function Ratio() As Double
            Return m_ratio
        End Function

        Public Function GetMajorTicks() As Double()
            Return m_majorTicks
        End Function

        Public Function GetMinorTicks() As Double()
            Return m_minorTicks
        End Function

        ''' <summary>
        ''' Multipliers of each decade's base where major ticks go: styles 1 to 3 mark only the
        ''' decade, 4 adds 3, and other values add 2 and 5.
        ''' </summary>
        Private Shared Function GetMajorLogTicks(ByVal style As Short) As Double()
            Select Case style
                Case 1
                    Return New Double() {10}
                Case 2
                    Return New Double() {10}

                Case 3
                    Return New Double() {10}
                Case 4
                    Return New Double() {3, 10}
                Case Else
                    Return New Double() {2, 5, 10}
            End Select
        End Function

        ''' <summary>
        ''' Multipliers for minor ticks within each decade, growing denser from style 1 to style 3.
        ''' </summary>
        Private Shared Function GetMinorLogTicks(ByVal style As Short) As Double()
            Select Case style
                Case 1
                    Return New Double() {3}
                Case 2
                    Return New Double() {2, 5}
                Case 3
                    Return New Double() {2, 3, 4, 5, 6, 7, 8, 9}
                Case 4
                    Return New Double() {1.5, 2, 2.5, 4, 5, 6, 7, 8, 9}
                Case Else
                    Return New Double() {1.5, 3, 4, 6, 7, 8, 9}

            End Select
        End Function

        Public Function ResExp() As Integer
            Return m_resExp
        End Function
        ''' <summary>
        ''' Pass 0 measures the tick spacing and pass 1 the tick origin's remainder modulo the
        ''' spacing. Pass 1 is skipped when the origin lies more than 1e11 spacings out or the
        ''' remainder is under 1% of the spacing. Only the first three significant digits of each
        ''' value count, and its resolution is the exponent of the last non-zero one: spacing 0.05
        ''' gives -2, and 250 gives 1. The smaller result wins; time formats, or no usable value,
        ''' keep the start value 1000.
        ''' </summary>
        Private Sub CalcResExp()
            ' Calculate optimum resolution exponent based on current graph state.
            Const MAX_RESOLUTION_EXPONENT_32BIT As Integer = 1000
            Dim temp As Integer
            Dim pass As Short

            ' No resolution exponent in logarithmic mode
            If Logarithmic Then Exit Sub

            Dim newResExp As Integer = MAX_RESOLUTION_EXPONENT_32BIT

            If (NumberFormat <= XYGraphNumberFormat.Scientific) Then

                ' Find minimum resolution exponent of origin, origin+range, tickOrigin or tickOrigin+tickSpacing
                pass = 0

                Do
                    Dim diff As Double
                    Dim quot As Double

                    If pass > 0 Then
                        quot = TickOrigin / TickSpacing
                        If (quot < 0) Then
                            quot = quot * -1
                        End If
                        If (quot > 100000000000) Then
                            Exit Do
                        End If
                    End If

                    If (pass > 0) Then
                        diff = TickOrigin Mod TickSpacing
                    Else
                        diff = TickSpacing
                    End If
                    If (pass > 0) Then
                        quot = diff / TickSpacing
                        If (quot < 0) Then
                            quot = quot * -1
                        End If

                        If (quot < 0.01) Then
                            Exit Do
                        End If
                    End If
                    Dim tempbcd As Bcd
                    tempbcd = New Bcd()
                    DoubleToBcd(tempbcd, diff, -2000)
                    ' A sign of 0 means the value was zero or rounded away, and that pass yields
                    ' nothing.
                    If tempbcd.sign <> 0 Then
                        If Convert.ToInt32(tempbcd.data(3)) + 1 > 4 _
                                AndAlso (Convert.ToInt32(tempbcd.data(2)) + 1) = 10 Then
                            tempbcd.data(2) = System.Convert.ToChar(0)
                            If (Convert.ToInt32(tempbcd.data(1)) + 1) = 10 Then
                                tempbcd.data(1) = System.Convert.ToChar(0)
                                If (Convert.ToInt32(tempbcd.data(0)) + 1) = 10 Then
                                    tempbcd.data(2) = tempbcd.data(1)
                                    tempbcd.data(1) = System.Convert.ToChar(0)
                                    tempbcd.exp = tempbcd.exp + 1
                                End If
                            End If
                        End If
                        If Convert.ToInt32(tempbcd.data(2)) > 0 Then
                            temp = 3
                        ElseIf Convert.ToInt32(tempbcd.data(1)) > 0 Then
                            temp = 2
                        Else
                            temp = 1
                        End If
                        ' temp counts the significant digits among the first three, so the
                        ' resolution is the exponent less that count, plus one; for 250, exponent
                        ' 2 and two digits give 1.
                        temp = tempbcd.exp - temp + 1
                        If (temp < newResExp) Then newResExp = temp
                    End If
                    ' Resolution for 64 bit digits is always smaller
                    pass += 1
                Loop While (pass <= 1)

            End If

            If (newResExp <> m_resExp) Then
                m_resExp = newResExp
            End If

        End Sub
        ''' <summary>
        ''' Fills theBcd from n's 14-significant-digit E13 text: the sign, 1 or -1 (or 0 for zero,
        ''' which returns at once), the decimal exponent, and the digits as character codes equal to
        ''' their values. With sigExp -2000, as CalcResExp passes, exp exceeds 14 and the rounding
        ''' block is skipped.
        ''' </summary>
        Private Sub DoubleToBcd(ByRef theBcd As Bcd, ByVal n As Double, ByVal sigExp As Integer)
            Dim exp As Integer
            Dim maxSigFigs As Integer = 14

            Dim newBuf(22) As Char

            ' Convert number to normalized BCD (0.DDDDDDDDDDDDDDD x 10 ^ exp)

            ' Set sign in BCD
            If (n <> 0.0) Then
                If n > 0.0 Then
                    theBcd.sign = 1
                Else
                    theBcd.sign = -1
                End If
            Else
                theBcd.sign = 0
                Exit Sub
            End If

            'Remove the sign
            If n < 0.0 Then
                n = n * -1
            End If
            Dim exponentAt As Integer
            'store string representation of n
            newBuf = n.ToString("E13").ToCharArray
            exponentAt = 16
            ' The exponent is parsed from the text after the E, which the E format writes with a
            ' sign and three digits.
            theBcd.exp = System.Convert.ToInt32(n.ToString("E13").Substring(exponentAt))
            'now convert the string to our array
            Dim index As Integer = 0
            Dim baseNum As Integer = System.Convert.ToInt32("0"c)
            Dim tempInt As Integer
            ' Digits are stored as character codes 0 to 9, not as the characters '0' to '9'.
            theBcd.data(index) = System.Convert.ToChar(System.Convert.ToInt32(newBuf(0)) - baseNum)
            index += 1
            For i As Integer = 2 To 15
                tempInt = System.Convert.ToInt32(newBuf(i))
                theBcd.data(index) = System.Convert.ToChar(tempInt - baseNum)
                index += 1
            Next
            ' Round the number based on the significant digits in the output.
            ' Set the theBcd's significant figures 
            exp = (theBcd.exp - sigExp + 1)    ' 0.DDDDDDDDD x 10 ^ sigExp
            If (exp < maxSigFigs) Then
                maxSigFigs = exp
                If (maxSigFigs >= 0) Then
                    Dim digit As Integer
                    Dim index2 As Integer
                    theBcd.carryOut = 0 ' 5 at position resExp + 1 unset
                    theBcd.data(maxSigFigs) = System.Convert.ToChar(System.Convert.ToInt32(theBcd.data(maxSigFigs)) + 5)
                    ' Propagate carry from positions resExp through 7.
                    digit = Convert.ToInt32(theBcd.data(maxSigFigs))
                    index2 = maxSigFigs
                    While (digit > 9)
                        digit = digit - 10
                        theBcd.data(index2) = System.Convert.ToChar(digit)
                        index2 -= 1
                        digit = Convert.ToInt32(theBcd.data(index2))
                        digit = digit - 1
                        theBcd.data(index2) = System.Convert.ToChar(digit)
                    End While
                    If (theBcd.carryOut > 0) Then
                        maxSigFigs += 1
                        theBcd.exp = theBcd.exp + 1
                        index2 = maxSigFigs
                        For index = 0 To maxSigFigs
                            theBcd.data(index2) = theBcd.data(index2 - 1)
                            index2 -= 1
                        Next
                        theBcd.data(index2) = System.Convert.ToChar(1)
                    End If
                End If
                If (maxSigFigs <= 0) Then
                    theBcd.sign = 0
                    Exit Sub
                End If
            End If
            theBcd.sigDigits = System.Convert.ToChar(maxSigFigs)
            Return
        End Sub

        ''' <summary>
        ''' Holder for a number in decimal digit form: sign, decimal exponent, significant-digit
        ''' count, and the digits themselves in data(0) to data(14).
        ''' </summary>
        Friend Class Bcd
            Public sign As Integer
            Public sigDigits As Char
            Public exp As Integer
            Public carryOut As UInt16
            Public data() As Char
            Public Sub New()
                ReDim data(14)
            End Sub

        End Class
    End Class  'End XYGraphAxis Class

    'XYGraphTrace class represents a single trace of the XYGraph widget
    Friend Class XYGraphTrace
        ''' <summary>
        ''' Starting capacity for the index list GetVisiblePoints builds; it does not limit how many
        ''' points a trace holds.
        ''' </summary>
        Public PointCapacity As Long = 100
        ''' <summary>
        ''' The owning graph, read for SharedX, trace 1's X data, the X axis's Logarithmic flag and
        ''' the repaint after new points.
        ''' </summary>
        Private m_graph As WXYGraph = Nothing
        Private m_pointSymbol As Integer
        Private m_pointImage As Bitmap
        Public TraceLabel As String = String.Empty
        Private m_TracePen As Color = Color.Black
        ''' <summary>
        ''' Pen and brush rebuilt from TracePen whenever the colour changes; the graph draws lines,
        ''' pointers and labels with them.
        ''' </summary>
        Public TrueTracePen As Pen = New Pen(Color.Black)
        Public TrueTraceBrush As Brush = New SolidBrush(Color.Black)
        Public TraceVisible As Boolean = True
        ''' <summary>
        ''' Both arrays start empty rather than Nothing, so UpdatePoints can compare lengths before
        ''' both have been assigned.
        ''' </summary>
        Private m_xdata() As Single = New Single() {}
        Private m_yData() As Single = New Single() {}
        ''' <summary>
        ''' The paired points the graph draws and markers snap to, rebuilt by UpdatePoints.
        ''' </summary>
        Private m_value As New Collections.Generic.List(Of PointF)

        Friend Sub New(ByVal graph As WXYGraph)
            MyBase.New
            m_graph = graph
        End Sub


#Region "Point Symbol"
        Public Property PointSymbol() As Integer
            Get
                Return m_pointSymbol
            End Get
            Set(ByVal Value As Integer)
                ' Accepts -15 to 15, and the image is re-chosen at once.
                If (Value > -16 AndAlso Value < 16) Then
                    m_pointSymbol = Value
                    SetPointImage()
                Else
                    WidgetManagement.Report_Error(Errors.INVALID_POINT_SYMBOL)
                End If
            End Set
        End Property

        Public ReadOnly Property PointImage() As Image
            Get
                Return m_pointImage
            End Get
        End Property

        Private Sub SetPointImage()
            ' Only the absolute value picks the bitmap; the graph reads the sign to decide on
            ' connecting lines. 0 leaves no image.
            Select Case Math.Abs(m_pointSymbol)
                Case 1
                    m_pointImage = My.Resources.PointSymbol1
                Case 2
                    m_pointImage = My.Resources.PointSymbol2
                Case 3
                    m_pointImage = My.Resources.PointSymbol3
                Case 4
                    m_pointImage = My.Resources.PointSymbol4
                Case 5
                    m_pointImage = My.Resources.PointSymbol5
                Case 6
                    m_pointImage = My.Resources.PointSymbol6
                Case 7
                    m_pointImage = My.Resources.PointSymbol7
                Case 8
                    m_pointImage = My.Resources.PointSymbol8
                Case 9
                    m_pointImage = My.Resources.PointSymbol9
                Case 10
                    m_pointImage = My.Resources.PointSymbol10
                Case 11
                    m_pointImage = My.Resources.PointSymbol11
                Case 12
                    m_pointImage = My.Resources.PointSymbol12
                Case 13
                    m_pointImage = My.Resources.PointSymbol13
                Case 14
                    m_pointImage = My.Resources.PointSymbol14
                Case 15
                    m_pointImage = My.Resources.PointSymbol15
                Case Else
                    m_pointImage = Nothing
            End Select
            If (m_pointImage IsNot Nothing) Then
                m_pointImage.MakeTransparent()
            End If
        End Sub
#End Region
        ''' <summary>
        ''' Releases the pen and brush; TraceCount calls it for the traces it drops.
        ''' </summary>
        Public Sub Dispose()
            'Dispose of the pens and brushes
            TrueTracePen.Dispose()
            TrueTraceBrush.Dispose()
        End Sub
#Region "Trace Color"
        <TypeConverter(GetType(ColorNameTypeConverter)), _
            Editor(GetType(PhysicalPenColorUITypeEditor), GetType(System.Drawing.Design.UITypeEditor)), _
             CategoryAttribute("Appearance")> _
        Public Property TracePen() As System.Drawing.Color
            Get
                Return m_TracePen
            End Get
            Set(ByVal value As System.Drawing.Color)
                ' The old pen and brush are disposed and new ones made, so both always match the
                ' colour.
                m_TracePen = value
                If TrueTracePen IsNot Nothing Then
                    TrueTracePen.Dispose()
                End If
                If TrueTraceBrush IsNot Nothing Then
                    TrueTraceBrush.Dispose()
                End If
                TrueTraceBrush = New SolidBrush(m_TracePen)
                TrueTracePen = New Pen(m_TracePen)
            End Set
        End Property
#End Region

#Region "Valid Points and XData and YData"
        Public Property ValidPoints() As Integer
            Get
                Return m_value.Count
            End Get
            Set(ByVal value As Integer)
                Dim newList As New Collections.Generic.List(Of PointF)
                ' Keeps the first value points. List.GetRange throws if value exceeds the count,
                ' which the graph's ValidPoints check rules out. The X and Y arrays are kept, so
                ' the next XData or YData assignment restores every point.
                newList.AddRange(m_value.GetRange(0, value))
                m_value = newList
            End Set
        End Property

        Public Property XData() As Single()
            Get
                Return m_xdata
            End Get
            Set(ByVal value As Single())
                ' Points are rebuilt only when the X and Y lengths match, so changing both to a
                ' new length draws nothing new until the second assignment.
                m_xdata = value
                UpdatePoints()
            End Set
        End Property

        Public Property YData() As Single()
            Get
                Return m_yData
            End Get
            Set(ByVal value As Single())
                m_yData = value
                UpdatePoints()
            End Set
        End Property
        Private Sub UpdatePoints()
            If m_graph.SharedX Then
                ' With SharedX, this trace's Y pairs with trace 1's X array, and its own X array
                ' is ignored.
                If m_graph.m_traces(0).m_xdata.Length = m_yData.Length Then
                    m_value.Clear()
                    For i As Integer = 0 To m_yData.Length - 1
                        m_value.Add(New PointF(m_graph.m_traces(0).m_xdata(i), m_yData(i)))
                    Next
                    If (m_graph IsNot Nothing) Then
                        m_graph.InvalidateGrid()
                    End If
                End If

            ElseIf m_xdata.Length = m_yData.Length Then
                m_value.Clear()

                For i As Integer = 0 To m_xdata.Length - 1
                    m_value.Add(New PointF(m_xdata(i), m_yData(i)))
                Next
                If (m_graph IsNot Nothing) Then
                    m_graph.InvalidateGrid()
                End If
            End If
        End Sub

        ''' <summary>
        ''' The live list, not a copy; the graph indexes it directly for drawing, marker snapping
        ''' and arrow-key steps.
        ''' </summary>
        Friend ReadOnly Property Values() As Collections.Generic.List(Of PointF)
            Get
                Return m_value
            End Get
        End Property

#End Region

#Region "Graph Functions"
        ''' <summary>
        ''' Returns the indices, in list order, of points whose X lies strictly inside (origin,
        ''' origin + range), or (origin, origin * range) on a logarithmic X axis, where range is
        ''' GetRange's span. Points exactly on either edge are left out.
        ''' </summary>
        Public Function GetVisiblePoints( _
            ByVal range As Double, ByVal origin As Double) As Collections.Generic.List(Of Integer)

            Dim ret As New Collections.Generic.List(Of Integer)(PointCapacity)
            Dim upperBound As Double = origin + range
            If m_graph.m_XAxis.Logarithmic Then
                upperBound = origin * range
            End If
            For i As Integer = 0 To m_value.Count - 1
                Dim val As PointF = m_value(i)
                If (val.X > origin) Then
                    If (m_value(i).X < upperBound) Then
                        ret.Add(i)
                    End If
                End If
            Next
            Return ret
        End Function

        ''' <summary>
        ''' Same span test as GetVisiblePoints, returning the first matching index as Width and the
        ''' last as Height, or -1 where none is found. X values 0, 1, 2, 3, 4 with origin 0 and
        ''' range 4 give 1 and 3.
        ''' </summary>
        Public Function GetStartEndPoint( _
        ByVal range As Double, ByVal origin As Double) As Size

            Dim startPnt As Integer = -1
            Dim endPnt As Integer = -1
            Dim upperBound As Double = origin + range
            If m_graph.m_XAxis.Logarithmic Then
                upperBound = origin * range
            End If
            For i As Integer = 0 To m_value.Count - 1
                Dim val As PointF = m_value(i)
                If (val.X > origin) Then
                    If (m_value(i).X < upperBound) Then
                        If startPnt = -1 Then startPnt = i Else endPnt = i
                    End If
                End If
            Next
            Return New Size(startPnt, endPnt)
        End Function

#End Region
    End Class

    Public Enum XYGraphAxisType
        X
        Y
    End Enum

    ''' <summary>
    ''' CreateRectangles uses the numeric value, capped at 3, as the readout row count, so the order
    ''' matters.
    ''' </summary>
    Public Enum XYGraphGraphMarker
        None
        One
        Two
        Delta
        Ratio
    End Enum

    ''' <summary>
    ''' The order matters: FindBestFitFormat tries values 1 through Scientific, and
    ''' FormatToStringLen treats Minutes and later as time formats.
    ''' </summary>
    Public Enum XYGraphNumberFormat
        Auto
        Fixed
        Engineering
        Scientific
        Minutes
        Hours
        Days
        Clock12
        Clock24
    End Enum

    Public Enum XYGraphOrientation
        Up
        Down
        Left
        Right
    End Enum

    ''' <summary>
    ''' Minor draws the major lines too.
    ''' </summary>
    Public Enum XYGraphShowGrid
        None
        Major
        Minor
    End Enum

End Class 'End XYGraph Class
