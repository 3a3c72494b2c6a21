' Implements the dialog and generic attributes that the widget framework reads and writes on the
' bars widget. Most position, size, title and window-style properties keep no state here. They
' forward to WidgetSharedLibrary and pass the control itself. The rest are plain backing fields or
' read through to the base control. Size, S_SYS_MENU and A_SYS_MENU are built on other properties
' in this file, so their values follow those. The field block at the end holds the state that the
' bar, scale and layout properties of the widget share.
#Const BSDesign = True
#Region "Options"

Option Explicit On
Option Strict On
#End Region

#Region "Imports"
Imports System.ComponentModel
Imports System.Windows.Forms.Design
Imports System.Drawing.Design

Imports WidgetControl
#End Region

Partial Public Class WBars

#Region "IDialogAttributes"
#Region "Background"
    ''' <summary>
    ''' Reads and writes the base control's BackColor directly and keeps no state of its own.
    ''' </summary>
    Public Property Background() As System.Drawing.Color Implements IDialogAttributes.Background
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            MyBase.BackColor = value
        End Set
    End Property
#End Region

#Region "Border"
    ''' <summary>
    ''' Border is only stored and returned, and setting it triggers no redraw.
    ''' </summary>
    Private m_border As Boolean
    Public Property Border() As Boolean Implements IDialogAttributes.Border
        Get
            Return m_border
        End Get
        Set(ByVal value As Boolean)
            m_border = value
        End Set
    End Property
#End Region

#Region "Focus"
    ''' <summary>
    ''' The getter reports whether the base control has focus. The setter moves the whole parent
    ''' form rather than just this control.
    ''' </summary>
    Public Property Focus() As Boolean Implements IGenericAttributes.Focus
        Get
            Return MyBase.Focused
        End Get
        Set(ByVal value As Boolean)
            ' ContainedForm is the only parent type that gets ApplicationFocus set. For any other
            ' form the cast yields Nothing and that step is skipped.
            Dim CFrm As ContainedForm = TryCast(ImmediateParentForm, ContainedForm)
            If CFrm IsNot Nothing Then CFrm.ApplicationFocus = Not value
            ' False shows the parent form and focuses this control. True hides the form and calls
            ' BPW_FocusHTBasicWindow. Either branch needs ImmediateParentForm to be non-null.
            If Not value Then
                ImmediateParentForm.Show()
                MyBase.Focus()
            Else
                ImmediateParentForm.Hide()
                WidgetManagement.BPW_FocusHTBasicWindow()
            End If
        End Set
    End Property
#End Region

#Region "Height"
    ''' <summary>
    ''' Height, Width, X and Y keep no value here. Each one reads and writes through the matching
    ''' WidgetSharedLibrary dialog call for this control.
    ''' </summary>
    Public Property Height() As Integer Implements IDialogAttributes.Height
        Get
            Return WidgetSharedLibrary.DialogHeight(Me)
        End Get
        Set(ByVal value As Integer)
            WidgetSharedLibrary.DialogHeight(Me) = value
        End Set
    End Property
#End Region

#Region "HelpFile"
    ''' <summary>
    ''' HelpFile and HelpTopic are stored for the framework. The F1 and right-click handlers pass
    ''' only WidgetName to ShowContextHelp.
    ''' </summary>
    Private m_helpFile As String
    Public Property HelpFile() As String Implements IGenericAttributes.HelpFile
        Get
            Return m_helpFile
        End Get
        Set(ByVal value As String)
            m_helpFile = value
        End Set
    End Property
#End Region

#Region "HelpTopic"
    Private m_helpTopic As String
    Public Property HelpTopic() As String Implements IGenericAttributes.HelpTopic
        Get
            Return m_helpTopic
        End Get
        Set(ByVal value As String)
            m_helpTopic = value
        End Set
    End Property
#End Region

#Region "InsideHeight"
    ''' <summary>
    ''' For a level-0 widget the parent form's client height is reported instead of this control's,
    ''' so a parent form must be present in that case.
    ''' </summary>
    Public ReadOnly Property InsideHeight() As Integer Implements IGenericAttributes.InsideHeight
        Get
            Dim result As Integer = ClientSize.Height
            If WidgetSharedLibrary.IsLevel0Widget(Me) Then
                result = ImmediateParentForm.ClientSize.Height
            End If
            Return result
        End Get
    End Property
#End Region

#Region "InsideWidth"
    ''' <summary>
    ''' Same rule as InsideHeight, applied to the width.
    ''' </summary>
    Public ReadOnly Property InsideWidth() As Integer Implements IGenericAttributes.InsideWidth
        Get
            Dim result As Integer = ClientSize.Width
            If WidgetSharedLibrary.IsLevel0Widget(Me) Then
                result = ImmediateParentForm.ClientSize.Width
            End If
            Return result
        End Get
    End Property
#End Region

#Region "RestoreScreen"
    ''' <summary>
    ''' Always reads False, whatever was written.
    ''' </summary>
    Public Property RestoreScreen() As Boolean Implements IGenericAttributes.RestoreScreen
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
            ' Empty Set option just kept to provide legacy Kscript support
        End Set
    End Property
#End Region

#Region "StackingOrder"
    ''' <summary>
    ''' The position of this control in its parent's Controls collection, counted from 0. With no
    ''' parent the getter falls through to the Integer default of 0, and the setter does nothing.
    ''' </summary>
    Public Property StackingOrder() As Integer Implements IGenericAttributes.StackingOrder
        Get
            If Parent IsNot Nothing AndAlso Parent.Controls IsNot Nothing Then
                Return Parent.Controls.IndexOf(Me)
            End If
        End Get
        Set(ByVal value As Integer)
            If Parent IsNot Nothing AndAlso Parent.Controls IsNot Nothing Then
                ' SetChildIndex changes the z-order, and for docked siblings that also changes the
                ' order in which they are laid out.
                Parent.Controls.SetChildIndex(Me, value)
            End If
        End Set
    End Property
#End Region

#Region "UserData"
    Dim m_userData As String
    Public Property UserData() As String Implements IGenericAttributes.UserData
        Get
            Return m_userData
        End Get
        Set(ByVal value As String)
            m_userData = value
        End Set
    End Property
#End Region

#Region "Version"
    'The value returned has to be in the form 0.00
    Const m_Version As String = "10.0"
    Public ReadOnly Property Version() As String Implements IGenericAttributes.Version
        Get
            Return m_Version
        End Get
    End Property
#End Region

#Region "Visible"
    ''' <summary>
    ''' Keeps the last value set in either mode, but only the design-mode getter reads it.
    ''' </summary>
    Dim m_Visible As Boolean = True
    ''' <summary>
    ''' In design mode the setter only records the value and the getter returns it, so the base
    ''' control's Visible is left alone. At run time the getter reads the base control and the
    ''' setter goes through WidgetSharedLibrary.
    ''' </summary>
    Public Property Visible() As Boolean Implements IGenericAttributes.Visible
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
#End Region

#Region "Width"
    Public Property Width() As Integer Implements IDialogAttributes.Width
        Get
            Return WidgetSharedLibrary.DialogWidth(Me)
        End Get
        Set(ByVal value As Integer)
            WidgetSharedLibrary.DialogWidth(Me) = value
        End Set
    End Property
#End Region

#Region "Size"
    ''' <summary>
    ''' Size is composed from Width and Height, so both parts go through WidgetSharedLibrary.
    ''' Setting it writes Width first, then Height.
    ''' </summary>
    Public Property Size() As System.Drawing.Size
        Get
            Return New System.Drawing.Size(Width, Height)
        End Get
        Set(ByVal value As System.Drawing.Size)
            Width = value.Width
            Height = value.Height
        End Set
    End Property
#End Region

#Region "X"
    Public Property X() As Integer Implements IDialogAttributes.X
        Get
            Return WidgetSharedLibrary.DialogX(Me)
        End Get
        Set(ByVal value As Integer)
            WidgetSharedLibrary.DialogX(Me) = value
        End Set
    End Property
#End Region

#Region "Y"
    Public Property Y() As Integer Implements IDialogAttributes.Y
        Get
            Return WidgetSharedLibrary.DialogY(Me)
        End Get
        Set(ByVal value As Integer)
            WidgetSharedLibrary.DialogY(Me) = value
        End Set
    End Property
#End Region

#Region "Maximizable"
    ''' <summary>
    ''' The window-style flags are held per control by WidgetSharedLibrary, not in fields of this
    ''' class.
    ''' </summary>
    Public Property Maximizable() As Boolean Implements IDialogAttributes.Maximizable
        Get
            Return WidgetSharedLibrary.Maximizable(Me)
        End Get
        Set(ByVal value As Boolean)
            WidgetSharedLibrary.Maximizable(Me) = value
        End Set
    End Property
#End Region

#Region "Minimizable"
    Public Property Minimizable() As Boolean Implements IDialogAttributes.Minimizable
        Get
            Return WidgetSharedLibrary.Minimizable(Me)
        End Get
        Set(ByVal value As Boolean)
            WidgetSharedLibrary.Minimizable(Me) = value
        End Set
    End Property
#End Region

#Region "Movable"
    Public Property Movable() As Boolean Implements IDialogAttributes.Movable
        Get
            Return WidgetSharedLibrary.Movable(Me)
        End Get
        Set(ByVal value As Boolean)
            WidgetSharedLibrary.Movable(Me) = value
        End Set
    End Property
#End Region

#Region "Resizable"
    Public Property Resizable() As Boolean Implements IDialogAttributes.Resizable
        Get
            Return WidgetSharedLibrary.Resizable(Me)
        End Get
        Set(ByVal value As Boolean)
            WidgetSharedLibrary.Resizable(Me) = value
        End Set
    End Property
#End Region

#Region "S_SYS_MENU"
    ''' <summary>
    ''' SystemMenu is the full list of entries held by WidgetSharedLibrary. S_SYS_MENU and
    ''' A_SYS_MENU below are views of it.
    ''' </summary>
    Public Property SystemMenu() As String() Implements IDialogAttributes.SystemMenu
        Get
            Return WidgetSharedLibrary.SystemMenu(Me)
        End Get
        Set(ByVal value As String())
            WidgetSharedLibrary.SystemMenu(Me) = value
        End Set
    End Property

    Public Property S_SYS_MENU() As String Implements IDialogAttributes.S_SYS_MENU
        Get
            ' Returns the first entry, or an empty string when the list is empty.
            If SystemMenu.Length = 0 Then
                Return String.Empty
            End If
            Return SystemMenu(0)
        End Get
        Set(ByVal value As String)
            ' Setting replaces the whole menu with a single entry. After S_SYS_MENU = "Close" the
            ' list is {"Close"}, whatever it held before.
            Dim entries As New List(Of String)
            entries.Add(value)
            SystemMenu = entries.ToArray
        End Set
    End Property

    ''' <summary>
    ''' The same array as SystemMenu under the array-form name, in both directions.
    ''' </summary>
    Public Property A_SYS_MENU() As String() Implements IDialogAttributes.A_SYS_MENU
        Get
            Return SystemMenu
        End Get
        Set(ByVal value As String())
            SystemMenu = value
        End Set
    End Property

    ''' <summary>
    ''' The count and the last menu event come from WidgetSharedLibrary and cannot be set here.
    ''' </summary>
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

#End Region

#Region "Title "
    Public Property Title() As String Implements IDialogAttributes.Title
        Get
            Return WidgetSharedLibrary.DialogTitle(Me)
        End Get
        Set(ByVal value As String)
            WidgetSharedLibrary.DialogTitle(Me) = value
        End Set
    End Property
#End Region

#Region "Closable"
    ''' <summary>
    ''' Closeable maps to no interface member, unlike the other window flags. It is listed in
    ''' VisibleProperties, so it still appears in the property list.
    ''' </summary>
    Public Property Closeable() As Boolean
        Get
            Return WidgetSharedLibrary.Closable(Me)
        End Get
        Set(ByVal value As Boolean)
            WidgetSharedLibrary.Closable(Me) = value
        End Set
    End Property
#End Region

#End Region


#Region "Widget Attributes"
    ''' <summary>
    ''' Upper bound, in pixels, on bar count times slot size when BarSeparation is set by hand.
    ''' </summary>
    Private Const c_MaxDisplayWidth As Integer = 32767
    ''' <summary>
    ''' The bars in display order. The constructor adds one bar and BarCount never goes below one,
    ''' which internalCurrentBar and Initialize rely on when they read m_bars(0).
    ''' </summary>
    Private m_bars As List(Of SingleBar)
    ''' <summary>
    ''' The bar that per-bar properties act on. Nothing stands for the first bar, and the getters
    ''' fill it in on first use.
    ''' </summary>
    Private m_currentBar As SingleBar
    Private m_appearance As Appearance
    Private m_autoPosition As Boolean
    Private m_autoScale As Boolean
    Private m_barBackground As System.Drawing.Color
    Private m_barSeparation As Integer
    ''' <summary>
    ''' Width of each bar inside its slot. A slot's extent along the stacking axis is
    ''' m_barSeparation plus this width.
    ''' </summary>
    Public m_barWidth As Integer
    ''' <summary>
    ''' Index of the bar to scroll into view, counted from 0.
    ''' </summary>
    Private m_firstBar As Integer
    Private m_labelBackground As System.Drawing.Color
    Private m_LabelPen As System.Drawing.Color
    Private m_labelWidth As Integer
    Private m_limitsBackground As System.Drawing.Color
    Private m_limitsLine As Boolean
    Private m_limitsPen As System.Drawing.Color
    Private m_limitsWidth As Integer
    Private m_logarithmic As Boolean
    ''' <summary>
    ''' Scale range shared by all bars. The Maximum and Minimum setters also push it to m_Limits and
    ''' to SingleBar's shared Max and Min.
    ''' </summary>
    Private m_maximum As NumberOrString
    Private averageWidth As Integer
    Private labelHeight As Integer
    Private m_minimum As NumberOrString
    ''' <summary>
    ''' Decides the dock side of each bar and of the scale control.
    ''' </summary>
    Private m_orientation As BarOrientation
    Private m_scrollIncrement As BarsScrollIncrement
    Private m_scrollPosition As Integer
    Private m_scrollable As Boolean
    Private m_showLabels As Boolean
    ''' <summary>
    ''' Mirrors m_Limits.Visible, set together with it by ShowLimits.
    ''' </summary>
    Public m_showLimits As Boolean
    Private m_showValues As Boolean
    Private m_valueBackground As System.Drawing.Color
    Private m_valuePen As System.Drawing.Color
    Private m_valueWidth As Integer
#End Region

End Class
