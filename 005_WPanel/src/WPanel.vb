' A Windows Forms panel widget that exposes its settings through the WidgetControl attribute
' interfaces and limits what a property grid shows. Geometry, title, window-style flags and the
' system menu are read and written through WidgetSharedLibrary. Help text, user data, scroll
' settings and the background image are kept in fields or mapped onto the base panel's scrolling
' and image properties. The ICustomTypeDescriptor members pass through to TypeDescriptor, except
' the property queries, which FilterProperties trims to the VisibleProperties list. SizeControl
' chooses between fixed size, auto scrolling and proportional child resizing, and the resize,
' paint, mouse and key handlers report events or show context help through WidgetManagement.
Imports System
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Design
Imports Microsoft.VisualBasic

Imports WidgetControl
''' <summary>
''' Shadows many Control members (Height, Width, Visible, Focus, Size, Name), so code and tools
''' holding a WPanel get the widget meaning, while MyBase still reaches the plain panel values.
''' </summary>
<ToolboxBitmap(GetType(System.Windows.Forms.Panel))> _
Public Class WPanel
    Inherits System.Windows.Forms.Panel
    Implements ICustomTypeDescriptor
    Implements WidgetControl.IWidget
    Implements WidgetControl.IGenericAttributes
    Implements WidgetControl.IDialogAttributes

    ''' <summary>
    ''' Identifiers stored for the IWidget contract and exposed through ID and SysID; the class
    ''' itself never assigns them after construction.
    ''' </summary>
    Private m_ID As Short = 0
    Private m_SysID As Short = 0
    Public Property ID() As Short Implements WidgetControl.IWidget.ID
        Get
            Return m_ID
        End Get
        Set(ByVal Value As Short)
            m_ID = Value
        End Set
    End Property
    Public Property SysID() As Short Implements WidgetControl.IWidget.SysID
        Get
            Return m_SysID
        End Get
        Set(ByVal Value As Short)
            m_SysID = Value
        End Set
    End Property
    ''' <summary>
    ''' By-name lookups all go to WidgetSharedLibrary with this panel as the target; this class adds
    ''' no name handling of its own.
    ''' </summary>
    Public Property Attribute(ByVal name As String) As Object Implements WidgetControl.IWidget.Attribute
        Get
            Return WidgetSharedLibrary.Attribute(Me, name)
        End Get
        Set(ByVal value As Object)
            WidgetSharedLibrary.Attribute(Me, name) = value
        End Set
    End Property
    Public Overloads ReadOnly Property AttributeType(ByVal name As String) As System.Type Implements WidgetControl.IWidget.AttributeType
        Get
            Return WidgetSharedLibrary.AttributeType(Me, name)
        End Get
    End Property
    Public Overloads ReadOnly Property HasAttribute(ByVal name As String) As Boolean Implements WidgetControl.IWidget.HasAttribute
        Get
            Return WidgetSharedLibrary.HasAttribute(Me, name)
        End Get
    End Property
    Shared ReadOnly Property CreatesWindow() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Function AddToParent(ByVal parent As Object) As WidgetControl.Errors Implements WidgetControl.IWidget.AddToParent
        ' Always returns ERR_BPLUS_NOTIMPLEMENTED and attaches nothing: the caller adds the panel.
        Return Errors.ERR_BPLUS_NOTIMPLEMENTED
    End Function
    ''' <summary>
    ''' Shared name that the right-click and F1 handlers pass to ShowContextHelp.
    ''' </summary>
    Shared ReadOnly Property WidgetName() As String
        Get
            Return "Panel"
        End Get
    End Property
    ''' <summary>
    ''' Returns the same array FilterProperties uses, so these names match what a property grid is
    ''' offered, less any descriptor that is not browsable.
    ''' </summary>
    Public ReadOnly Property PropertyNames() As String() Implements WidgetControl.IWidget.PropertyNames
        Get
            Return VisibleProperties
        End Get
    End Property

    Private m_helpFile As String = ""
    Private m_helpTopic As String = ""
    Private m_userData As String = ""

    Private Const m_Version As String = "10.0"

    ''' <summary>
    ''' New panels start with no scrolling and a single-line border, which matches SizeControl None
    ''' and Border True.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        AutoScroll = False
        BorderStyle = BorderStyle.FixedSingle
    End Sub
    ''' <summary>
    ''' Assigns through the shadowed properties, so Title, X and Y go to WidgetSharedLibrary rather
    ''' than to the base control.
    ''' </summary>
    Public Sub Initialize() Implements WidgetControl.IWidget.Initialize
        Title = "Panel"
        X = 0
        Y = 0
    End Sub
    ''' <summary>
    ''' FindForm walks up the parent chain; Focus, InsideHeight and InsideWidth act on the form it
    ''' returns.
    ''' </summary>
    Private ReadOnly Property ImmediateParentForm() As Form
        Get
            Return FindForm()
        End Get
    End Property
    ''' <summary>
    ''' Names a property grid may show; FilterProperties only tests membership, so the order here
    ''' does not affect the order of the results.
    ''' </summary>
    Private VisibleProperties() As String = {"Background", "BackgroundBitmap", "Border", "Closeable", "Height", _
            "HelpFile", "HelpTopic", "InsideHeight", "InsideWidth", "Maximizable", "Minimizable", "MinimumXOrigin", _
            "MinimumYOrigin", "Movable", "Resizable", "ScrollHeight", "ScrollHeightUnits", "ScrollJustification", _
            "ScrollWidth", "ScrollWidthUnits", "ScrollXOrigin", "ScrollYOrigin", "SizeControl", "StackingOrder", "SystemMenu", _
            "SystemMenuCount", "SystemMenuEvent", "Title", "UserData", "Version", "Visible", "Width", "X", "Y", _
            "Location", "Size", "Name"}

    ''' <summary>
    ''' Builds a fresh collection, keeping a descriptor only if its name is in VisibleProperties, it
    ''' is browsable, and it is not already present. For example, InsideWidth is kept, while
    ''' BackColor is not on the list and is dropped, so the colour appears only as Background.
    ''' </summary>
    Private Function FilterProperties(ByVal pdc As PropertyDescriptorCollection) As PropertyDescriptorCollection
        Dim FilteredProperties As New PropertyDescriptorCollection(New PropertyDescriptor() {})
        Dim BasicProperties As New List(Of String)

        For Each sBasicProperty As String In VisibleProperties
            BasicProperties.Add(sBasicProperty)
        Next sBasicProperty

        For Each pdcProperty As PropertyDescriptor In pdc
            ' If name of property of the "real" object matches name on list 
            ' of visible properties, add it to the property collection
            ' send to IDE for display; if not true, property is not visible
            If BasicProperties.Contains(pdcProperty.Name) _
                    AndAlso pdcProperty.IsBrowsable AndAlso Not FilteredProperties.Contains(pdcProperty) Then
                FilteredProperties.Add(pdcProperty)
            End If
        Next pdcProperty

        Return FilteredProperties

    End Function
    ''' <summary>
    ''' Each pass-through calls TypeDescriptor with noCustomTypeDesc set to True, which skips this
    ''' ICustomTypeDescriptor implementation; otherwise the call would come back into these methods
    ''' and recurse.
    ''' </summary>
    Public Shadows Function GetAttributes() As System.ComponentModel.AttributeCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetAttributes
        Return TypeDescriptor.GetAttributes(Me, True)
    End Function
    Public Shadows Function GetClassName() As String Implements System.ComponentModel.ICustomTypeDescriptor.GetClassName
        Return TypeDescriptor.GetClassName(Me, True)
    End Function
    Public Shadows Function GetComponentName() As String Implements System.ComponentModel.ICustomTypeDescriptor.GetComponentName
        Return TypeDescriptor.GetComponentName(Me, True)
    End Function
    Public Shadows Function GetConverter() As TypeConverter Implements System.ComponentModel.ICustomTypeDescriptor.GetConverter
        Return TypeDescriptor.GetConverter(Me, True)
    End Function
    Public Shadows Function GetDefaultEvent() As EventDescriptor Implements System.ComponentModel.ICustomTypeDescriptor.GetDefaultEvent
        Return TypeDescriptor.GetDefaultEvent(Me, True)
    End Function
    Public Shadows Function GetDefaultProperty() As PropertyDescriptor Implements System.ComponentModel.ICustomTypeDescriptor.GetDefaultProperty
        Return TypeDescriptor.GetDefaultProperty(Me, True)
    End Function
    Public Shadows Function GetEditor(ByVal editorBaseType As System.Type) As Object Implements System.ComponentModel.ICustomTypeDescriptor.GetEditor
        Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function
    Public Shadows Function GetEvents(ByVal attributes() As System.Attribute) As System.ComponentModel.EventDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, attributes, True)
    End Function

    Public Shadows Function GetEvents() As System.ComponentModel.EventDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)
    End Function

    ''' <summary>
    ''' Both GetProperties overloads go through FilterProperties, so attribute-filtered and
    ''' unfiltered queries are trimmed the same way.
    ''' </summary>
    Public Shadows Function GetProperties(ByVal attributes() As System.Attribute) As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
        Return FilterProperties(TypeDescriptor.GetProperties(Me, attributes, True))
    End Function
    Public Shadows Function GetProperties() As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
        Return FilterProperties(TypeDescriptor.GetProperties(Me, True))
    End Function
    ''' <summary>
    ''' Every descriptor, whether filtered or not, reads and writes its value on this panel itself.
    ''' </summary>
    Public Shadows Function GetPropertyOwner(ByVal pd As System.ComponentModel.PropertyDescriptor) As Object Implements System.ComponentModel.ICustomTypeDescriptor.GetPropertyOwner
        Return Me
    End Function
    Public Shadows Property Background() As Color Implements WidgetControl.IDialogAttributes.Background
        Get
            Return BackColor
        End Get
        Set(ByVal value As Color)
            BackColor = value
        End Set
    End Property
    ''' <summary>
    ''' Only FixedSingle counts as a border: a panel set to Fixed3D elsewhere reads False here, and
    ''' setting False always clears the border to None.
    ''' </summary>
    Public Shadows Property Border() As Boolean Implements WidgetControl.IDialogAttributes.Border
        Get
            Return (BorderStyle = BorderStyle.FixedSingle)
        End Get
        Set(ByVal value As Boolean)
            If value Then
                BorderStyle = BorderStyle.FixedSingle
            Else
                BorderStyle = BorderStyle.None
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter reports Control.Focused. Setting False shows the containing form and focuses the
    ''' panel; setting True hides the form and passes focus to BPW_FocusHTBasicWindow.
    ''' </summary>
    Public Shadows Property Focus() As Boolean Implements WidgetControl.IGenericAttributes.Focus
        Get
            Return Focused
        End Get
        Set(ByVal value As Boolean)
            ' A ContainedForm parent is told first, with ApplicationFocus set to the opposite of
            ' value, before the form is shown or hidden.
            Dim cf As ContainedForm = TryCast(ImmediateParentForm, ContainedForm)
            If cf IsNot Nothing Then cf.ApplicationFocus = (Not value)
            If value = False Then
                ImmediateParentForm.Show()
                MyBase.Focus()
            Else
                ImmediateParentForm.Hide()
                WidgetManagement.BPW_FocusHTBasicWindow()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Shadows Control.Height, so Me.Height in this class (including in Size) is the dialog height
    ''' from WidgetSharedLibrary; the resize handler reads MyBase.Height for the real pixel size.
    ''' </summary>
    Public Shadows Property Height() As Integer Implements WidgetControl.IDialogAttributes.Height
        Get
            Return WidgetSharedLibrary.DialogHeight(Me)
        End Get
        Set(ByVal value As Integer)
            WidgetSharedLibrary.DialogHeight(Me) = value
        End Set
    End Property
    Public Shadows Property HelpFile() As String Implements WidgetControl.IGenericAttributes.HelpFile
        Get
            Return m_helpFile
        End Get
        Set(ByVal Value As String)
            m_helpFile = Value
        End Set
    End Property
    Public Shadows Property HelpTopic() As String Implements WidgetControl.IGenericAttributes.HelpTopic
        Get
            Return m_helpTopic
        End Get
        Set(ByVal Value As String)
            m_helpTopic = Value
        End Set
    End Property
    ''' <summary>
    ''' For a level-0 widget the inside height is the containing form's client height less 2, so a
    ''' client height of 300 gives 298; otherwise the panel's own client height is returned.
    ''' </summary>
    Public Shadows ReadOnly Property InsideHeight() As Integer Implements WidgetControl.IGenericAttributes.InsideHeight
        Get
            Dim intHeight As Integer = ClientSize.Height
            If WidgetSharedLibrary.IsLevel0Widget(Me) Then
                intHeight = ImmediateParentForm.ClientSize.Height - 2
            End If
            Return intHeight
        End Get
    End Property
    ''' <summary>
    ''' Same rule as InsideHeight, applied to width.
    ''' </summary>
    Public Shadows ReadOnly Property InsideWidth() As Integer Implements WidgetControl.IGenericAttributes.InsideWidth
        Get
            Dim intWidth As Integer = ClientSize.Width
            If WidgetSharedLibrary.IsLevel0Widget(Me) Then
                intWidth = ImmediateParentForm.ClientSize.Width - 2
            End If
            Return intWidth
        End Get
    End Property
    ''' <summary>
    ''' Always reads False; assignments are accepted and ignored.
    ''' </summary>
    Public Shadows Property RestoreScreen() As Boolean Implements WidgetControl.IGenericAttributes.RestoreScreen
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property
    Public Shadows Property StackingOrder() As Integer Implements WidgetControl.IGenericAttributes.StackingOrder
        Get
            ' With no parent, the getter falls through and returns 0 and the setter does nothing.
            If (Not Parent Is Nothing AndAlso Not Parent.Controls Is Nothing) Then
                ' The index in the parent's Controls collection is also the WinForms z-order,
                ' where index 0 is drawn on top.
                Return Parent.Controls.IndexOf(Me)
            End If
        End Get
        Set(ByVal value As Integer)
            If Not Parent Is Nothing Then
                ' SetChildIndex moves the panel within the z-order, and the other children shift
                ' to make room.
                Parent.Controls.SetChildIndex(Me, value)
            End If
        End Set
    End Property
    Public Shadows Property UserData() As String Implements WidgetControl.IGenericAttributes.UserData
        Get
            Return m_userData
        End Get
        Set(ByVal Value As String)
            m_userData = Value
        End Set
    End Property
    Public Shadows ReadOnly Property Version() As String Implements WidgetControl.IGenericAttributes.Version
        Get
            Return m_Version
        End Get
    End Property

    Private m_Visible As Boolean = True 'Since designer does not set TRUE for Form object
    ''' <summary>
    ''' At design time the stored flag is reported instead of the base Visible; at run time the
    ''' getter reads the live base value, so the field only matters while designing.
    ''' </summary>
    Public Shadows Property Visible() As Boolean Implements WidgetControl.IGenericAttributes.Visible
        Get
            If Me.DesignMode Then
                Return m_Visible
            Else
                Return MyBase.Visible
            End If
        End Get
        Set(ByVal value As Boolean)
            m_Visible = value
            ' At design time only the field changes, so the panel stays visible on the design
            ' surface whatever the flag says.
            If Not DesignMode Then
                WidgetSharedLibrary.Visible(Me) = value
            End If
        End Set
    End Property
    Public Shadows Property Width() As Integer Implements WidgetControl.IDialogAttributes.Width
        Get
            Return WidgetSharedLibrary.DialogWidth(Me)
        End Get
        Set(ByVal value As Integer)
            WidgetSharedLibrary.DialogWidth(Me) = value
        End Set
    End Property

    ''' <summary>
    ''' Built from the shadowed Width and Height, so Size reports and sets the dialog dimensions
    ''' from WidgetSharedLibrary rather than the base Size; width is applied before height.
    ''' </summary>
    Public Shadows Property Size() As System.Drawing.Size
        Get
            Return New System.Drawing.Size(Me.Width, Me.Height)
        End Get
        Set(ByVal value As System.Drawing.Size)
            Me.Width = value.Width
            Me.Height = value.Height
        End Set
    End Property

    Public Shadows Property X() As Integer Implements WidgetControl.IDialogAttributes.X
        Get
            Return WidgetSharedLibrary.DialogX(Me)
        End Get
        Set(ByVal value As Integer)
            WidgetSharedLibrary.DialogX(Me) = value
        End Set
    End Property
    Public Shadows Property Y() As Integer Implements WidgetControl.IDialogAttributes.Y
        Get
            Return WidgetSharedLibrary.DialogY(Me)
        End Get
        Set(ByVal value As Integer)
            WidgetSharedLibrary.DialogY(Me) = value
        End Set
    End Property
    ''' <summary>
    ''' Maximizable, Minimizable, Movable and Resizable keep no state here; each reads and writes
    ''' through WidgetSharedLibrary.
    ''' </summary>
    Public Shadows Property Maximizable() As Boolean Implements WidgetControl.IDialogAttributes.Maximizable
        Get
            Return WidgetSharedLibrary.Maximizable(Me)
        End Get
        Set(ByVal Value As Boolean)
            WidgetSharedLibrary.Maximizable(Me) = Value
        End Set
    End Property

    Public Shadows Property Minimizable() As Boolean Implements WidgetControl.IDialogAttributes.Minimizable
        Get
            Return WidgetSharedLibrary.Minimizable(Me)
        End Get
        Set(ByVal Value As Boolean)
            WidgetSharedLibrary.Minimizable(Me) = Value
        End Set
    End Property
    Public Shadows Property Movable() As Boolean Implements WidgetControl.IDialogAttributes.Movable
        Get
            Return WidgetSharedLibrary.Movable(Me)
        End Get
        Set(ByVal Value As Boolean)
            WidgetSharedLibrary.Movable(Me) = Value
        End Set
    End Property
    Public Shadows Property Resizable() As Boolean Implements WidgetControl.IDialogAttributes.Resizable
        Get
            Return WidgetSharedLibrary.Resizable(Me)
        End Get
        Set(ByVal Value As Boolean)
            WidgetSharedLibrary.Resizable(Me) = Value
        End Set
    End Property
    ''' <summary>
    ''' The menu itself is held by WidgetSharedLibrary; S_SYS_MENU and A_SYS_MENU below are
    ''' single-string and array views of it.
    ''' </summary>
    Public Shadows Property SystemMenu() As String() Implements WidgetControl.IDialogAttributes.SystemMenu
        Get
            Return WidgetSharedLibrary.SystemMenu(Me)
        End Get
        Set(ByVal Value() As String)
            WidgetSharedLibrary.SystemMenu(Me) = Value
        End Set
    End Property
    ''' <summary>
    ''' Reading gives the first entry, or an empty string when the menu is empty. Writing replaces
    ''' the whole menu with a one-entry array, so assigning a string to a three-entry menu leaves
    ''' just that string.
    ''' </summary>
    Public Shadows Property S_SYS_MENU() As String Implements WidgetControl.IDialogAttributes.S_SYS_MENU
        Get
            If SystemMenu.Length = 0 Then
                Return String.Empty
            Else
                Return SystemMenu(0)
            End If
        End Get
        Set(ByVal Value As String)
            Dim menu As New List(Of String)
            menu.Add(Value)
            SystemMenu = menu.ToArray()
        End Set
    End Property

    ''' <summary>
    ''' The same array as SystemMenu, exposed under a second interface name.
    ''' </summary>
    Public Shadows Property A_SYS_MENU() As String() Implements WidgetControl.IDialogAttributes.A_SYS_MENU
        Get
            Return SystemMenu
        End Get
        Set(ByVal Value() As String)
            SystemMenu = Value
        End Set
    End Property

    Public Shadows ReadOnly Property SystemMenuCount() As Integer Implements WidgetControl.IDialogAttributes.SystemMenuCount
        Get
            Return WidgetSharedLibrary.SystemMenuCount(Me)
        End Get
    End Property

    Public Shadows ReadOnly Property SystemMenuEvent() As Integer Implements WidgetControl.IDialogAttributes.SystemMenuEvent
        Get
            Return WidgetSharedLibrary.SystemMenuEvent(Me)
        End Get
    End Property
    Public Shadows Property Title() As String Implements WidgetControl.IDialogAttributes.Title
        Get
            Return WidgetSharedLibrary.DialogTitle(Me)
        End Get
        Set(ByVal Value As String)
            WidgetSharedLibrary.DialogTitle(Me) = Value
        End Set
    End Property

    ''' <summary>
    ''' Path of the image currently loaded as the background; the empty string means no image.
    ''' </summary>
    Private m_BackgroundBitmap As String = ""
    <System.ComponentModel.Editor(GetType(System.Windows.Forms.Design.FileNameEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property BackgroundBitmap() As String
        ' Name of the file that defines the panel background
        ' On entry, set BackgroundImage property of panel
        ' condition of incoming filename
        ' not provided set attribute to nil
        ' invalid filename error
        ' update internal property (for use by property grid) with argument
        ' create an image from the file
        ' associate image with BackgroundImage property        -- this property does actual drawing on the screen
        Get
            Return m_BackgroundBitmap
        End Get
        Set(ByVal value As String)
            If value Is Nothing Or value = "" Then
                m_BackgroundBitmap = ""
                ' The replaced image is disposed, which also releases its file.
                If Me.BackgroundImage IsNot Nothing Then Me.BackgroundImage.Dispose()
                Me.BackgroundImage = Nothing
            ElseIf My.Computer.FileSystem.FileExists(value) Then
                m_BackgroundBitmap = value
                ' The new image is loaded before the old one is disposed, so a load that throws
                ' leaves the previous image on screen.
                Dim anImage As Image = Image.FromFile(m_BackgroundBitmap)
                If Me.BackgroundImage IsNot Nothing Then Me.BackgroundImage.Dispose()
                Me.BackgroundImage = anImage
                ' Refresh repaints at once, which raises Paint and so also logs a REPAINT event.
                Me.Refresh()
            Else
                ' A path that does not exist is reported, and both the stored path and the image
                ' stay as they were.
                WidgetControl.WidgetManagement.Report_Error(Errors.BPW_FILE_NOT_FOUND)
            End If
        End Set
    End Property

    Public Property Closeable() As Boolean
        Get
            Return WidgetSharedLibrary.Closable(Me)
        End Get
        Set(ByVal value As Boolean)
            WidgetSharedLibrary.Closable(Me) = value
        End Set
    End Property

    ''' <summary>
    ''' Most negative horizontal origin, in pixels: client width minus the scroll maximum minus 1,
    ''' so 200 - 499 - 1 = -300. With no horizontal bar showing it is 0.
    ''' </summary>
    Public ReadOnly Property MinimumXOrigin() As Integer
        Get
            Dim origin As Integer = ClientSize.Width - HorizontalScroll.Maximum - 1
            If Not HorizontalScroll.Visible Then origin = 0
            Return origin
        End Get
    End Property

    ''' <summary>
    ''' Vertical counterpart of MinimumXOrigin, in pixels.
    ''' </summary>
    Public ReadOnly Property MinimumYOrigin() As Integer
        Get
            Dim origin As Integer = ClientSize.Height - VerticalScroll.Maximum - 1
            If Not VerticalScroll.Visible Then origin = 0
            Return origin
        End Get
    End Property

    ''' <summary>
    ''' Extent in units, not pixels. VB's / gives a Double that is rounded on assignment to Integer,
    ''' so a maximum of 103 with 5-pixel units gives 20.6, stored as 21. With the bar hidden, the
    ''' client height is used instead, so 200 pixels gives 40.
    ''' </summary>
    Public Property ScrollHeight() As Integer
        Get
            Dim iHeight As Integer = VerticalScroll.Maximum / ScrollHeightUnits
            If Not VerticalScroll.Visible Then iHeight = ClientSize.Height / ScrollHeightUnits
            Return iHeight
        End Get
        Set(ByVal value As Integer)
            ' Converts units to pixels with one extra unit, so 99 units of 5 gives 500 pixels. A
            ' result over 32767 is reported and AutoScrollMinSize is left unchanged; otherwise
            ' only its height changes.
            Dim iHeight As Integer = (value + 1) * ScrollHeightUnits
            If iHeight > 32767 Then
                WidgetManagement.Report_Error(Errors.BPW_OUT_OF_RANGE)
            Else
                AutoScrollMinSize = New Size(AutoScrollMinSize.Width, iHeight)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Pixels per vertical scroll unit, default 5, used by ScrollHeight, ScrollYOrigin and the
    ''' layout handler.
    ''' </summary>
    Private m_ScrollHeightUnits As Integer = 5
    Public Property ScrollHeightUnits() As Integer
        Get
            Return m_ScrollHeightUnits
        End Get
        Set(ByVal value As Integer)
            ' Keeping the value in 1 to 32767 also stops the divisions in ScrollHeight and
            ' ScrollYOrigin from dividing by zero. The value also becomes the distance one
            ' vertical arrow click scrolls.
            If value < 1 Or value > 32767 Then
                WidgetManagement.Report_Error(Errors.BPW_OUT_OF_RANGE)
            Else
                m_ScrollHeightUnits = value
                VerticalScroll.SmallChange = value
            End If
        End Set
    End Property

    Public Enum PanelScrollJustification
        Top
        Bottom
    End Enum

    Private m_ScrollJustification As PanelScrollJustification = PanelScrollJustification.Top
    Public Property ScrollJustification() As PanelScrollJustification
        Get
            Return m_ScrollJustification
        End Get
        Set(ByVal value As PanelScrollJustification)
            ' An enum parameter can carry any integer, so a value such as CType(2,
            ' PanelScrollJustification) reaches the else branch and is reported.
            If value = PanelScrollJustification.Top OrElse value = PanelScrollJustification.Bottom Then
                m_ScrollJustification = value
            Else
                WidgetManagement.Report_Error(Errors.BPW_OUT_OF_RANGE)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Pixels per horizontal scroll unit, default 5, used by ScrollWidth, ScrollXOrigin and the
    ''' layout handler.
    ''' </summary>
    Private m_ScrollWidthUnits As Integer = 5
    ''' <summary>
    ''' Horizontal counterpart of ScrollHeight, with the same rounding on read, the same one-unit
    ''' pad on set and the same 32767-pixel limit.
    ''' </summary>
    Public Property ScrollWidth() As Integer
        Get
            Dim iWidth As Integer = HorizontalScroll.Maximum / ScrollWidthUnits
            If Not HorizontalScroll.Visible Then iWidth = ClientSize.Width / ScrollWidthUnits
            Return iWidth
        End Get
        Set(ByVal value As Integer)
            Dim iWidth As Integer = (value + 1) * ScrollWidthUnits
            If iWidth > 32767 Then
                WidgetManagement.Report_Error(Errors.BPW_OUT_OF_RANGE)
            Else
                AutoScrollMinSize = New Size(iWidth, AutoScrollMinSize.Height)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same 1 to 32767 range as ScrollHeightUnits, applied to the horizontal bar's SmallChange.
    ''' </summary>
    Public Property ScrollWidthUnits() As Integer
        Get
            Return m_ScrollWidthUnits
        End Get
        Set(ByVal value As Integer)
            If value < 1 Or value > 32767 Then
                WidgetManagement.Report_Error(Errors.BPW_OUT_OF_RANGE)
            Else
                m_ScrollWidthUnits = value
                HorizontalScroll.SmallChange = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Uses the WinForms sign convention: AutoScrollPosition reads back negative when scrolled but
    ''' is set with positive offsets. A value of -4 with 5-pixel units scrolls 20 pixels, and
    ''' reading then gives -20 / 5 = -4. Positive values and values below -32768 are reported.
    ''' </summary>
    Public Property ScrollXOrigin() As Integer
        Get
            Return AutoScrollPosition.X / ScrollWidthUnits
        End Get
        Set(ByVal value As Integer)
            If value > 0 Or value < -32768 Then
                WidgetManagement.Report_Error(Errors.BPW_OUT_OF_RANGE)
            Else
                Dim iXOrigin As Integer = Math.Abs(value) * ScrollWidthUnits
                ' Abs of the current Y keeps the vertical position unchanged, because the setter
                ' expects positive offsets.
                AutoScrollPosition = New Point(iXOrigin, Math.Abs(AutoScrollPosition.Y))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Vertical counterpart of ScrollXOrigin, measured in ScrollHeightUnits.
    ''' </summary>
    Public Property ScrollYOrigin() As Integer
        Get
            Return AutoScrollPosition.Y / ScrollHeightUnits
        End Get
        Set(ByVal value As Integer)
            If value > 0 Or value < -32768 Then
                WidgetManagement.Report_Error(Errors.BPW_OUT_OF_RANGE)
            Else
                Dim iYOrigin As Integer = Math.Abs(value) * ScrollHeightUnits
                AutoScrollPosition = New Point(Math.Abs(AutoScrollPosition.X), iYOrigin)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Chosen through SizeControl, which never leaves auto scrolling and child resizing on
    ''' together.
    ''' </summary>
    Public Enum PanelSizeControlEnum
        None
        Scrollable
        ResizeChildren
    End Enum
    ''' <summary>
    ''' True only in ResizeChildren mode; the SizeChanged handler reads it.
    ''' </summary>
    Private m_ResizeChildren As Boolean = False
    Private m_SizeControl As PanelSizeControlEnum = PanelSizeControlEnum.None

    Public Property SizeControl() As PanelSizeControlEnum
        Get
            Return m_SizeControl
        End Get
        Set(ByVal value As PanelSizeControlEnum)
            ' Each mode sets both AutoScroll and m_ResizeChildren, so switching from Scrollable to
            ' ResizeChildren also turns scrolling off.
            If value = PanelSizeControlEnum.None Then
                m_SizeControl = value
                AutoScroll = False
                m_ResizeChildren = False
            ElseIf value = PanelSizeControlEnum.Scrollable Then
                m_SizeControl = value
                AutoScroll = True
                m_ResizeChildren = False
            ElseIf value = PanelSizeControlEnum.ResizeChildren Then
                m_SizeControl = value
                AutoScroll = False
                m_ResizeChildren = True
            Else
                ' Integers outside the three members land here and change nothing.
                WidgetManagement.Report_Error(Errors.BPW_OUT_OF_RANGE)
            End If
        End Set
    End Property

    ''' <summary>
    ''' While auto scrolling is on, each layout pass writes the unit sizes back into SmallChange
    ''' whenever the bars hold other values, so one arrow click keeps moving one unit.
    ''' </summary>
    Private Sub WPanel_Layout(ByVal sender As Object, ByVal e As System.Windows.Forms.LayoutEventArgs) Handles Me.Layout
        If MyBase.AutoScroll = True Then
            If HorizontalScroll.SmallChange <> m_ScrollWidthUnits Then
                HorizontalScroll.SmallChange = m_ScrollWidthUnits
            End If
            If VerticalScroll.SmallChange <> m_ScrollHeightUnits Then
                VerticalScroll.SmallChange = m_ScrollHeightUnits
            End If
        End If
    End Sub

    ''' <summary>
    ''' Event codes passed to BPW_log_event together with a matching name.
    ''' </summary>
    Const EVENT_RESIZED As Integer = 0
    Const EVENT_REPAINT As Integer = 1

    ''' <summary>
    ''' Size recorded at the previous resize, starting at the 50 by 50 minimum; it is the base for
    ''' proportional scaling.
    ''' </summary>
    Private m_OldWidth As Integer = 50
    Private m_OldHeight As Integer = 50
    Private Sub WPanel_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
        ' Panels sizing minimum values are 50 X 50
        Dim iWidth As Integer = Math.Max(50, MyBase.Width)
        ' The clamped values are what m_OldWidth and m_OldHeight store, so the divisors used for
        ' scaling are never below 50.
        Dim iHeight As Integer = Math.Max(50, MyBase.Height)

        ' Scales each child's position and size by new over old on every axis that changed. With
        ' old width 50 and new width 100, a child at X 10 with width 20 has fractions 0.2 and 0.4,
        ' so it moves to X 20 with width 40. CInt rounds halves to even.
        If m_ResizeChildren Then

            Dim dblOldWidth As Double = m_OldWidth
            Dim dblOldHeight As Double = m_OldHeight
            Dim dblXFraction As Double = 0
            Dim dblYFraction As Double = 0
            Dim dblWidthFraction As Double = 0
            Dim dblHeightFraction As Double = 0

            Dim iWantedX, iWantedY As Integer
            Dim iWantedWidth, iWantedHeight As Integer

            For Each ctlChild As Control In Me.Controls
                iWantedX = ctlChild.Location.X
                iWantedY = ctlChild.Location.Y
                iWantedWidth = ctlChild.Width
                iWantedHeight = ctlChild.Height

                ' Compute new horizontal location
                ' Set child's location and size based on relative location & size in parent
                If dblOldWidth <> iWidth Then  ' Width has changed
                    dblXFraction = ctlChild.Location.X / dblOldWidth
                    dblWidthFraction = ctlChild.Width / dblOldWidth
                    iWantedX = CInt(dblXFraction * iWidth)
                    iWantedWidth = CInt(dblWidthFraction * iWidth)
                End If

                ' Compute new vertical location
                ' Set child's location and size based on relative location & size in parent
                If dblOldHeight <> iHeight Then  ' Height has changed
                    dblYFraction = ctlChild.Location.Y / dblOldHeight
                    dblHeightFraction = ctlChild.Height / dblOldHeight
                    iWantedY = CInt(dblYFraction * iHeight)
                    iWantedHeight = CInt(dblHeightFraction * iHeight)
                End If
                ' Location and Size are assigned to every child even when neither axis changed; in
                ' that case they receive their current values again.
                ctlChild.Location() = New Point(iWantedX, iWantedY)
                ctlChild.Size() = New Size(iWantedWidth, iWantedHeight)
            Next ctlChild
        End If
        ' Stored after scaling, so the next resize measures change against this size even when
        ' children were not scaled.
        m_OldWidth = iWidth
        m_OldHeight = iHeight

        ' Panel has no concept of parent or children and Windows already does widget-wide resize checks on child windows
        ' so simply raise event here
        WidgetManagement.BPW_log_event(Me, EVENT_RESIZED, "RESIZED")
    End Sub

    ''' <summary>
    ''' Logs a REPAINT event on every paint, including those caused by Refresh in BackgroundBitmap.
    ''' </summary>
    Private Sub WPanel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        WidgetManagement.BPW_log_event(Me, EVENT_REPAINT, "REPAINT")
    End Sub

    ''' <summary>
    ''' A right click first shows context help when WidgetManagement enables it. Every click, with
    ''' any button, then sets Focus to False, which shows the form and focuses the panel.
    ''' </summary>
    Private Sub WPanel_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseClick
        If e.Button = Windows.Forms.MouseButtons.Right AndAlso WidgetManagement.ShowContextHelpOnRightClick Then
            WidgetSharedLibrary.ShowContextHelp(Me, WidgetName)
        End If
        Focus = False
    End Sub
    ''' <summary>
    ''' Treating F1 as an input key lets it reach OnKeyDown as an ordinary keystroke.
    ''' </summary>
    Protected Overrides Function IsInputKey(ByVal keyData As Windows.Forms.Keys) As Boolean
        If keyData = Windows.Forms.Keys.F1 Then Return True
        Return MyBase.IsInputKey(keyData)
    End Function
    Protected Overrides Sub OnKeyDown(ByVal e As Windows.Forms.KeyEventArgs)
        ' Help is shown before the base call, so KeyDown handlers still run afterwards, for F1 as
        ' well.
        If (e.KeyData = Windows.Forms.Keys.F1) AndAlso WidgetManagement.ShowContextHelpOnF1 Then
            WidgetSharedLibrary.ShowContextHelp(Me, WidgetName)
        End If
        MyBase.OnKeyDown(e)
    End Sub

    ' hide designer set name from VB.Net so code generation persistence writes
    ' name as we desire
    <System.ComponentModel.Browsable(False)> _
    Public Shadows Property Name() As String
        Get
            ' This is for the Forms designer
            If Me.Site IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.Site.Name) Then
                ' Each read copies the designer's site name onto the control, so generated code
                ' writes the name the designer shows.
                MyBase.Name = Me.Site.Name
            End If
            Return MyBase.Name
        End Get
        Set(ByVal value As String)
            ' This is for the imports processing
            MyBase.Name = value
            ' This is so there is no conflict between what we think the name
            'should be V.S. the name that the designer thinks. (if you set a value
            'that is different than automatically determined designer value
            ' then it will generate code to set it at the end.
            If Me.Site IsNot Nothing Then
                Me.Site.Name = value
            End If
        End Set
    End Property
End Class
