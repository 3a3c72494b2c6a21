' Wraps a Windows Forms TextBox as a string-entry widget whose properties a host reads and writes
' by name through IWidget, IGenericAttributes and IDialogAttributes. Geometry, caption, system
' menu, visibility and generic attributes are passed to WidgetSharedLibrary, and invalid values
' are passed to WidgetManagement.Report_Error instead of being thrown. The ICustomTypeDescriptor
' members pass each query to TypeDescriptor, but property lists are narrowed to the names in
' VisibleProperties. Key and text handlers handle case conversion, insert and overtype editing,
' Escape insertion and optional clipping of single-line text. When m_PassEvents is set, they log
' DONE, KEYSTROKE and RETURN events through WidgetManagement.BPW_log_event.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Design
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Text
Imports WidgetControl
Imports System.IO

<ToolboxBitmap(GetType(TextBox)), _
Designer(GetType(WidgetControl.CustomControlDesigner))> Public Class WString
    Inherits TextBox
    Implements ICustomTypeDescriptor
    Implements IWidget
    Implements IGenericAttributes
    Implements IDialogAttributes

    ''' <summary>
    ''' Leaves m_PassEvents at its default of True, so the handlers log events.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Passing False builds a widget whose KeyDown, LostFocus and TextChanged handlers skip
    ''' BPW_log_event. All other handler behaviour stays the same.
    ''' </summary>
    Public Sub New(ByVal DoEvents As Boolean)
        MyBase.New()
        m_PassEvents = DoEvents
    End Sub

    ''' <summary>
    ''' Gives a new widget its default caption and a single-row, twenty-column layout without word
    ''' wrap. Columns, Rows and Title are stored through WidgetSharedLibrary, not on the TextBox
    ''' itself.
    ''' </summary>
    Public Sub Initialize() Implements IWidget.Initialize
        Me.Title = "String"
        Me.AutoSize = False
        Me.WordWrap = False
        Me.Columns = 20
        Me.Rows = 1
    End Sub

#Region "global_declarations"
    ''' <summary>
    ''' Checked before each of the three BPW_log_event calls in this class.
    ''' </summary>
    Private m_PassEvents As Boolean = True
    ''' <summary>
    ''' Starts in insert mode. The Insert key flips it, and KeyPress and InsertESCChar read it to
    ''' choose between inserting and overwriting.
    ''' </summary>
    Private m_InsertMode As Boolean = True

    ''' <summary>
    ''' Returns the form that hosts the control, or Nothing while the control is not on a form.
    ''' Focus, InsideHeight and InsideWidth use it.
    ''' </summary>
    Private ReadOnly Property ImmediateParentForm() As Form
        Get
            Return Me.FindForm
        End Get
    End Property

    ' ID property
    Private m_ID As Int16 = 0
    ''' <summary>
    ''' ID and SysID only hold values for the host; no code in this class reads them.
    ''' </summary>
    Public Property ID() As Int16 Implements IWidget.ID
        Get
            Return Me.m_ID
        End Get
        Set(ByVal Value As Int16)
            Me.m_ID = Value
        End Set
    End Property

    ' System ID property
    Private m_SysID As Int16 = 0
    Public Property SysID() As Int16 Implements IWidget.SysID
        Get
            Return Me.m_SysID
        End Get
        Set(ByVal Value As Int16)
            Me.m_SysID = Value
        End Set
    End Property

    ' Pass get/set to shared library
    Public Property Attribute(ByVal name As String) As Object Implements IGenericAttributes.Attribute
        Get
            ' WidgetSharedLibrary resolves the name against this instance; this class keeps no
            ' attribute table of its own.
            Return WidgetSharedLibrary.Attribute(Me, name)
        End Get
        Set(ByVal value As Object)
            WidgetSharedLibrary.Attribute(Me, name) = value
        End Set
    End Property

    ' Pass get_type to shared library
    Public ReadOnly Property AttributeType(ByVal name As String) As Type Implements IGenericAttributes.AttributeType
        Get
            ' The type lookup for a named attribute also goes to WidgetSharedLibrary, using the
            ' same instance.
            Return WidgetSharedLibrary.AttributeType(Me, name)
        End Get
    End Property

    ' Pass has_attribute to shared library
    Public ReadOnly Property HasAttribute(ByVal name As String) As Boolean Implements IGenericAttributes.HasAttribute
        Get
            Return WidgetSharedLibrary.HasAttribute(Me, name)
        End Get
    End Property

    ''' <summary>
    ''' A shared property, so the host can query it without creating an instance; it returns True
    ''' for this widget type.
    ''' </summary>
    Public Shared ReadOnly Property CreatesWindow() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The result is a status code, not an exception, and it is the same for every parent passed
    ''' in.
    ''' </summary>
    Public Function AddToParent(ByVal parent As Object) As Errors Implements IWidget.AddToParent
        Return Errors.ERR_BPLUS_NOTIMPLEMENTED  ' the caller adds it to the parent
    End Function

    ''' <summary>
    ''' The F1 and right-click handlers pass this name to ShowContextHelp.
    ''' </summary>
    Public Shared ReadOnly Property WidgetName() As String
        Get
            Return "String"
        End Get
    End Property

    ' private member for initial property list, including excluded properties
    Private VisibleProperties() As String = _
            (New String() {"AutoScroll", "Background", "Border", _
                          "Closeable", "FontSize", "Columns", "ConvertCase", _
                          "CopySelection", "CursorPosition", "CutSelection", "DeleteSelection", "Height", _
                           "HelpFile", "HelpTopic", "HorizontalScroll", _
                          "InsideHeight", "InsideWidth", "Line", "LineLength", "LineNumber", _
                          "Maximizable", "MaximumLength", "Minimizable", "Modified", "Movable", _
                          "Multiline", "PasswordCharacter", "Paste", "Pen", _
                          "ReadFile", "Resizable", "Rows", "Scrollbars", "Search", "Selection", "SelectionLength", "StackingOrder", _
                          "SystemMenu", "SystemMenuCount", _
                           "SystemMenuEvent", "TabStop", "TextLength", "Title", "UserData", "Value", "Version", "Visible", "VerticalScroll", "Width", _
                          "Writefile", "X", "Y", "Location", "Size", "Name"})

    ''' <summary>
    ''' Returns the same array that FilterProperties reads, so a caller that writes into it also
    ''' changes which properties get through the filter.
    ''' </summary>
    Public ReadOnly Property PropertyNames() As String() Implements IGenericAttributes.PropertyNames
        Get
            Return VisibleProperties
        End Get
    End Property

    ''' <summary>
    ''' Keeps a descriptor only when its Name is in VisibleProperties and the descriptor is
    ''' browsable. The result follows the order of pdc, not the order of the list. For example,
    ''' "Text" is not listed and is dropped. "Name" is listed but marked Browsable(False), so it is
    ''' dropped too.
    ''' </summary>
    Private Function FilterProperties(ByVal pdc As PropertyDescriptorCollection) As PropertyDescriptorCollection
        'Convert the list of PropertyDescriptors to a collection that the
        'ComponentModel can use, and return it.
        Dim FilteredProperties As PropertyDescriptorCollection

        ' Process properties
        Dim FilteredPropertyList As New List(Of String)
        ' The names are copied into a List only so that Contains can be used. Matching is exact,
        ' so "Writefile" matches only a property spelled that way.
        For Each Prop As String In VisibleProperties
            FilteredPropertyList.Add(Prop)
        Next
        FilteredProperties = _
            New PropertyDescriptorCollection(New PropertyDescriptor() {})
        For Each pd As PropertyDescriptor In pdc
            If FilteredPropertyList.Contains(pd.Name) Then
                If pd.IsBrowsable Then
                    ' Keeps a descriptor from being added twice if pdc holds it more than once.
                    If Not FilteredProperties.Contains(pd) Then
                        FilteredProperties.Add(pd)
                    End If
                End If
            End If
        Next
        Return FilteredProperties
    End Function

    ''' <summary>
    ''' Both directions go through the m_hFont handle. The getter builds the spec text from m_hFont.
    ''' The setter passes m_hFont to WidgetCreateFont and assigns the Font it returns.
    ''' </summary>
    Public Property FONTS() As String
        Get
            Return WidgetManagement.WidgetGetFontSpec(Me.m_hFont)
        End Get
        Set(ByVal Value As String)
            Me.Font = WidgetManagement.WidgetCreateFont(Value, Me.m_hFont)
        End Set
    End Property

    ''' <summary>
    ''' Stays IntPtr.Zero until FONTS is first set.
    ''' </summary>
    Private m_hFont As IntPtr = IntPtr.Zero

    ''' <summary>
    ''' Upper bound for MaximumLength; the Value setter also compares the total text length against
    ''' it.
    ''' </summary>
    Private Const c_MaxTextLength As Integer = 65535
    ''' <summary>
    ''' Largest number of lines the Value setter accepts when a string array is assigned to a
    ''' multiline box.
    ''' </summary>
    Private Const c_MaxNumLines As Integer = 32767

#End Region

#Region "Public Properties"

#Region " BPW_Generic_property "
    ''' <summary>
    ''' This and the other descriptor methods pass noCustomTypeDesc = True. TypeDescriptor therefore
    ''' reads the class metadata directly instead of calling back into this ICustomTypeDescriptor
    ''' implementation, which would recurse.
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

    Public Function GetEditor(ByVal editorBaseType As System.Type) As Object Implements ICustomTypeDescriptor.GetEditor
        Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function

    Public Function GetEvents(ByVal attributes() As Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, attributes, True)
    End Function

    Public Function GetEvents() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)
    End Function

    Public Function GetProperties(ByVal attributes() As Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        ' Only the two GetProperties overloads are filtered; attributes, events, editors and
        ' converters come back unfiltered.
        Return FilterProperties(TypeDescriptor.GetProperties(Me, attributes, True))
    End Function

    Public Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        Return FilterProperties(TypeDescriptor.GetProperties(Me, True))
    End Function

    Public Function GetPropertyOwner(ByVal pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
        ' Every property descriptor is reported as owned by this instance.
        Return Me
    End Function

    Public Overrides Property Font() As Font
        Get
            ' Only passes through to the base; the FONTS setter assigns through this property.
            Return MyBase.Font
        End Get
        Set(ByVal Value As Font)
            MyBase.Font = Value
        End Set
    End Property

    'Font updates
    Public Property FontSize() As String
        Get
            ' FontSize is the name listed in VisibleProperties. FONTS is not listed, so property
            ' grids show the font spec only under this name.
            Return Me.FONTS
        End Get
        Set(ByVal Value As String)
            Me.FONTS = Value
        End Set
    End Property


    Public Overloads Property [Background]() As System.Drawing.Color Implements IGenericAttributes.Background
        Get
            ' The host's Background attribute is the TextBox BackColor.
            Return MyBase.BackColor
        End Get
        Set(ByVal Value As Color)
            MyBase.BackColor = Value
        End Set
    End Property

    Public Overloads Property Border() As Boolean Implements IDialogAttributes.Border
        Get
            ' Only FixedSingle reads as True, so a Fixed3D border reports False.
            Return (Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle)
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
            Else
                Me.BorderStyle = System.Windows.Forms.BorderStyle.None
            End If
        End Set
    End Property

    Public Shadows Property Focus() As Boolean Implements IGenericAttributes.Focus
        Get
            ' Reports the live Focused state of the TextBox; no stored flag is involved.
            Return MyBase.Focused
        End Get
        Set(ByVal Value As Boolean)
            If Value = False Then
                Me.ImmediateParentForm.Show()
                MyBase.Focus()
            Else
                Me.ImmediateParentForm.Hide()
                WidgetControl.WidgetManagement.BPW_FocusHTBasicWindow()
            End If
        End Set
    End Property

    Public Overloads Property Height() As Integer Implements IDialogAttributes.Height
        Get
            ' Uses WidgetSharedLibrary.DialogHeight instead of the TextBox Height. Size and the
            ' DockChanged handler both go through this property.
            Return WidgetSharedLibrary.DialogHeight(Me)
        End Get
        Set(ByVal Value As Integer)
            WidgetSharedLibrary.DialogHeight(Me) = Value
        End Set
    End Property

    'help file / topic
    Private m_helpFile As String = ""
    Public Overloads Property HelpFile() As String Implements IGenericAttributes.HelpFile
        Get
            ' HelpFile and HelpTopic are only stored for the host; nothing in this class reads
            ' them.
            Return m_helpFile
        End Get
        Set(ByVal Value As String)
            m_helpFile = Value
        End Set
    End Property

    Private m_helpTopic As String = ""
    Public Overloads Property HelpTopic() As String Implements IGenericAttributes.HelpTopic
        Get
            Return m_helpTopic
        End Get
        Set(ByVal Value As String)
            m_helpTopic = Value
        End Set
    End Property

    Public Overloads ReadOnly Property InsideHeight() As Integer Implements IGenericAttributes.InsideHeight
        Get
            Dim temp As Integer
            ' Starts with the box's own client height. When WidgetSharedLibrary reports a level-0
            ' widget, the hosting form's client height is used instead. Example: a box with client
            ' height 20 on a form with client height 300 returns 300 at level 0.
            temp = Me.ClientSize.Height
            If WidgetSharedLibrary.IsLevel0Widget(Me) Then
                temp = Me.ImmediateParentForm.ClientSize.Height
            End If
            Return (temp)
        End Get
    End Property

    Public Overloads ReadOnly Property InsideWidth() As Integer Implements IGenericAttributes.InsideWidth
        Get
            Dim temp As Integer
            ' Same rule as InsideHeight, applied to widths.
            temp = Me.ClientSize.Width
            If WidgetSharedLibrary.IsLevel0Widget(Me) Then
                temp = Me.ImmediateParentForm.ClientSize.Width
            End If
            Return (temp)
        End Get
    End Property

    Public Overloads Property RestoreScreen() As Boolean Implements IGenericAttributes.RestoreScreen
        Get
            ' Always reads False, and the setter discards what it is given.
            Return False
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    Public Overloads Property StackingOrder() As Integer Implements IGenericAttributes.StackingOrder
        Get
            If Me.Parent IsNot Nothing AndAlso Me.Parent.Controls IsNot Nothing Then
                ' The value is the control's index in its parent's Controls collection. The setter
                ' moves it with SetChildIndex, which also changes the drawing order; index 0 is
                ' drawn on top.
                Return Me.Parent.Controls.IndexOf(Me)
            End If
        End Get
        Set(ByVal Value As Integer)
            If Me.Parent IsNot Nothing Then
                Me.Parent.Controls.SetChildIndex(Me, Value)
            End If
        End Set
    End Property

    ' private member
    Private m_userData As String = ""
    Public Overloads Property UserData() As String Implements IGenericAttributes.UserData
        Get
            Return m_userData
        End Get
        Set(ByVal Value As String)
            m_userData = Value
        End Set
    End Property

    ''' <summary>
    ''' Constant text returned by the Version property.
    ''' </summary>
    Private Const m_Version As String = "10.0"
    Public Overloads ReadOnly Property Version() As String Implements IGenericAttributes.Version
        Get
            Return m_Version
        End Get
    End Property

    Private m_Visible As Boolean = True
    Public Overloads Property Visible() As Boolean Implements IGenericAttributes.Visible
        Get
            ' In design mode the getter returns the stored value and the setter leaves the control
            ' alone. At run time the setter goes through WidgetSharedLibrary.Visible and the
            ' getter reads the base control's actual state.
            If Me.DesignMode Then
                Return m_Visible
            Else
                Return MyBase.Visible ' use base class since this class overloads this property
            End If
        End Get
        Set(ByVal Value As Boolean)
            m_Visible = Value
            If Not Me.DesignMode Then
                WidgetSharedLibrary.Visible(Me) = Value
            End If
        End Set
    End Property

    Public Overloads Property Width() As Integer Implements IDialogAttributes.Width
        Get
            ' Width goes through WidgetSharedLibrary.DialogWidth, in the same way as Height.
            Return WidgetSharedLibrary.DialogWidth(Me)
        End Get
        Set(ByVal Value As Integer)
            WidgetSharedLibrary.DialogWidth(Me) = Value
        End Set
    End Property

    ' Size property for SmartGuide
    Public Shadows Property Size() As System.Drawing.Size
        Get
            ' Built from this class's Width and Height, so both halves go through
            ' WidgetSharedLibrary. The setter applies width first, then height.
            Return New Drawing.Size(Width, Height)
        End Get
        Set(ByVal Value As System.Drawing.Size)
            Width = Value.Width
            Height = Value.Height
        End Set
    End Property

    Public Overloads Property X() As Integer Implements IDialogAttributes.X
        Get
            ' X and Y are dialog coordinates kept by WidgetSharedLibrary, not the TextBox Left and
            ' Top.
            Return WidgetSharedLibrary.DialogX(Me)
        End Get
        Set(ByVal Value As Integer)
            WidgetSharedLibrary.DialogX(Me) = Value
        End Set
    End Property

    Public Overloads Property Y() As Integer Implements IDialogAttributes.Y
        Get
            Return WidgetSharedLibrary.DialogY(Me)
        End Get
        Set(ByVal Value As Integer)
            WidgetSharedLibrary.DialogY(Me) = Value
        End Set
    End Property

#End Region

#Region " BPWDialog properties: for SMARTGUIDE "
    ' BPWDialog attribute properties
    Public Overloads Property Maximizable() As Boolean Implements IDialogAttributes.Maximizable
        Get
            ' Maximizable, Minimizable, Movable and Resizable each keep their value only in
            ' WidgetSharedLibrary.
            Return WidgetSharedLibrary.Maximizable(Me)
        End Get
        Set(ByVal value As Boolean)
            WidgetSharedLibrary.Maximizable(Me) = value
        End Set
    End Property

    Public Overloads Property Minimizable() As Boolean Implements IDialogAttributes.Minimizable
        Get
            Return WidgetSharedLibrary.Minimizable(Me)
        End Get
        Set(ByVal value As Boolean)
            WidgetSharedLibrary.Minimizable(Me) = value
        End Set
    End Property

    Public Overloads Property Movable() As Boolean Implements IDialogAttributes.Movable
        Get
            Return WidgetSharedLibrary.Movable(Me)
        End Get
        Set(ByVal value As Boolean)
            WidgetSharedLibrary.Movable(Me) = value
        End Set
    End Property

    Public Overloads Property Resizable() As Boolean Implements IDialogAttributes.Resizable
        Get
            Return WidgetSharedLibrary.Resizable(Me)
        End Get
        Set(ByVal value As Boolean)
            WidgetSharedLibrary.Resizable(Me) = value
        End Set
    End Property

    Public Overloads Property SystemMenu() As String() Implements IDialogAttributes.SystemMenu
        Get
            ' The full menu array is read and replaced through WidgetSharedLibrary. S_SYS_MENU and
            ' A_SYS_MENU are views of this property.
            Return WidgetSharedLibrary.SystemMenu(Me)
        End Get
        Set(ByVal Value() As String)
            WidgetSharedLibrary.SystemMenu(Me) = Value
        End Set
    End Property

    ' S_SYS_MENU is an alternative name for SystemMenu
    Public Overloads Property S_SYS_MENU() As String Implements IDialogAttributes.S_SYS_MENU
        Get
            ' Exposes only the first menu entry, or String.Empty when the menu has none. The
            ' setter replaces the whole menu with a one-item array. For example, setting "C" on a
            ' menu of {"A","B"} leaves {"C"}.
            If Me.SystemMenu.Length = 0 Then
                Return String.Empty
            Else
                Return Me.SystemMenu(0)
            End If
        End Get
        Set(ByVal value As String)
            Dim strList As New List(Of String)
            strList.Add(value)
            Me.SystemMenu = strList.ToArray
        End Set
    End Property

    ' A_SYS_MENU is an alternative name for SystemMenu for SmartGuide
    Public Overloads Property A_SYS_MENU() As String() Implements IDialogAttributes.A_SYS_MENU
        Get
            ' Another name for SystemMenu with the same array semantics; it keeps no state of its
            ' own.
            Return Me.SystemMenu
        End Get
        Set(ByVal Value() As String)
            Me.SystemMenu = Value
        End Set
    End Property

    ' SystemMenuCount is readonly
    ReadOnly Property SystemMenuCount() As Integer Implements IDialogAttributes.SystemMenuCount
        Get
            ' Read-only counts come from WidgetSharedLibrary, which keeps them up to date.
            Return WidgetSharedLibrary.SystemMenuCount(Me)
        End Get
    End Property

    ' SystemMenuEvent is readonly
    ReadOnly Property SystemMenuEvent() As Integer Implements IDialogAttributes.SystemMenuEvent
        Get
            Return WidgetSharedLibrary.SystemMenuEvent(Me)
        End Get
    End Property

    ' Title property - mapped to underlying Text property (caption on dialogs)
    Public Overloads Property Title() As String Implements IDialogAttributes.Title
        Get
            ' The caption is stored through WidgetSharedLibrary.DialogTitle; Initialize sets it to
            ' "String".
            Return WidgetSharedLibrary.DialogTitle(Me)
        End Get
        Set(ByVal Value As String)
            WidgetSharedLibrary.DialogTitle(Me) = Value
        End Set
    End Property
#End Region

#Region " BPW_String AutoScroll property "
    ''' <summary>
    ''' True by default. WordWrap is set to its inverse, and when it is False on a single-line box,
    ''' KeyPress trims text that overflows the client width.
    ''' </summary>
    Private m_AutoScroll As Boolean = True
    Public Property AutoScroll() As Boolean
        Get
            Return m_AutoScroll
        End Get
        Set(ByVal value As Boolean)
            m_AutoScroll = value
            ' AutoScroll on means no word wrap, and off means wrap. The Multiline setter applies
            ' the same rule again.
            If value = True Then
                Me.WordWrap = False
            Else
                Me.WordWrap = True
            End If
        End Set
    End Property
#End Region
#Region " BPW_String columns property "
    Public Property Columns() As Integer
        Get
            ' The column count is stored through WidgetSharedLibrary; Initialize sets it to 20.
            Return WidgetSharedLibrary.DialogColumns(Me)
        End Get
        Set(ByVal value As Integer)
            WidgetSharedLibrary.DialogColumns(Me) = value
        End Set
    End Property
#End Region

#Region " BPW_String Closeable property "
    ' Closeable - inverse of DisableSystemClose, maps to ControlBox
    Public Property Closeable() As Boolean
        Get
            ' Forwards to WidgetSharedLibrary.Closable; the property name and the library member
            ' are spelled differently.
            Return WidgetSharedLibrary.Closable(Me)
        End Get
        Set(ByVal value As Boolean)
            WidgetSharedLibrary.Closable(Me) = value
        End Set
    End Property
#End Region

#Region " BPW_String ConvertCase property "
    ''' <summary>
    ''' The mode chosen here is read by KeyPress to convert each typed character.
    ''' </summary>
    Private Enum CaseProcessing
        ConvertCase_None = 0
        ConvertCase_Upper = 1
        ConvertCase_Lower = 2
    End Enum
    Private m_ConvertCase As CaseProcessing = CaseProcessing.ConvertCase_None
    Public Property ConvertCase() As String
        Get
            ' Translates the stored mode into the host's keywords: UPSHIFT, DOWNSHIFT or NONE.
            If m_ConvertCase = CaseProcessing.ConvertCase_Upper Then
                Return "UPSHIFT"
            ElseIf m_ConvertCase = CaseProcessing.ConvertCase_Lower Then
                Return "DOWNSHIFT"
            Else
                Return "NONE"
            End If
        End Get
        Set(ByVal value As String)
            ' The comparison is exact and case-sensitive. Any other text, for example "upshift",
            ' is reported as STRING_VALUE_ERROR and the current mode is kept.
            If value = "UPSHIFT" Then
                m_ConvertCase = CaseProcessing.ConvertCase_Upper
            ElseIf value = "DOWNSHIFT" Then
                m_ConvertCase = CaseProcessing.ConvertCase_Lower
            ElseIf value = "NONE" Then
                m_ConvertCase = CaseProcessing.ConvertCase_None
            Else
                WidgetManagement.Report_Error(Errors.STRING_VALUE_ERROR)
            End If
        End Set
    End Property
#End Region

#Region " BPW_String Copy_Selection property "
    Public WriteOnly Property CopySelection() As Boolean
        Set(ByVal value As Boolean)
            ' The assigned value is ignored; any assignment copies the selection. CutSelection,
            ' DeleteSelection and Paste work the same way.
            Me.Copy()
        End Set
    End Property
#End Region

#Region " BPW_String Cursor_Position property "
    ' points to the beginning of the character that will be INSERTED at the cursor position
    ' 1-based, counted from the beginning of the line ie to get to the beginning of the line,
    ' set CursorPosition=1, not 0 - HOWEVER - readonly access is 0-based (set cursorposition=len(line) to get to end of line,
    ' doing len(line)+1 is the same as sending CursorPosition=1 which moves to the end of the next line)

    Public Property CursorPosition() As Integer
        Get
            ' Returns the caret's offset from the start of its line. Example: the line starts at
            ' index 10 and SelectionStart is 14, so the result is 4.
            Dim nFirstCharIndexOfCurrentLine As Integer = Me.GetFirstCharIndexOfCurrentLine
            Dim nCurrentSelectionPosition As Integer = Me.SelectionStart
            Return nCurrentSelectionPosition - nFirstCharIndexOfCurrentLine
        End Get
        Set(ByVal value As Integer)

            Dim nLineNumber As Integer
            Dim nNewLineNumber As Integer
            Dim FirstCharIndexOfCurrentLine As Integer
            Dim NewLineSelect As Boolean = False

            ' The target index is the current line's first character plus value. Example: the line
            ' starts at 10 and the next line starts at 16. A value of 5 gives 15, which is
            ' accepted; a value of 6 lands on the next line and is rejected.
            FirstCharIndexOfCurrentLine = Me.GetFirstCharIndexOfCurrentLine
            nLineNumber = MyBase.GetLineFromCharIndex(FirstCharIndexOfCurrentLine)

            ' The length test runs first, so GetLineFromCharIndex is only asked about indexes
            ' inside the text. An index equal to the text length, the caret after the last
            ' character, is allowed.
            If (FirstCharIndexOfCurrentLine + value) <= Me.Text.Length Then
                nNewLineNumber = MyBase.GetLineFromCharIndex(FirstCharIndexOfCurrentLine + value)

                If nNewLineNumber <> nLineNumber Then
                    NewLineSelect = True
                End If
            Else
                NewLineSelect = True
            End If

            ' A target past the end, or on a different line, is reported and the caret is left
            ' where it was.
            If NewLineSelect Then
                WidgetManagement.Report_Error(Errors.STRING_VALUE_ERROR)
                Exit Property
            End If

            ' Setting SelectionLength to 0 afterwards collapses any selection to a bare caret.
            Me.SelectionStart = FirstCharIndexOfCurrentLine + value
            MyBase.SelectionLength = 0
        End Set
    End Property

#End Region

#Region " BPW_String Cut_selection property "
    Public WriteOnly Property CutSelection() As Boolean
        Set(ByVal value As Boolean)
            Me.Cut()
        End Set
    End Property
#End Region

#Region " BPW_String delete_selection property "
    Public WriteOnly Property DeleteSelection() As Boolean
        Set(ByVal value As Boolean)
            ' Replaces the selection with nothing; when no text is selected, the text does not
            ' change.
            MyBase.SelectedText = String.Empty
        End Set
    End Property
#End Region

#Region " BPW_String horzscroll property "
    Public WriteOnly Property HorizontalScroll() As Integer
        Set(ByVal value As Integer)
            ' The value counts characters. It is multiplied by the font width from CustomDrawing
            ' before being passed to TextBoxAPIHelper; for example, 3 characters at width 7 gives
            ' 21.
            TextBoxAPIHelper.ScrollHorizontally(Me, value * WidgetControl.CustomDrawing.FontWidth(Me, Me.Font))
        End Set
    End Property
#End Region

#Region " BPW_String Line property "
    Public ReadOnly Property Line() As String
        Get
            ' An empty text has no lines, so the property returns an empty string before any index
            ' is computed.
            If MyBase.Lines.Length = 0 Then
                Return String.Empty
            End If

            Dim Beginning As Integer
            Dim CurrentLine As Integer
            Dim LineEnding As Integer

            ' The line runs from the current line's first character up to the first index that
            ' maps to another line, or up to TextLength.
            Beginning = Me.GetFirstCharIndexOfCurrentLine
            CurrentLine = MyBase.GetLineFromCharIndex(Beginning)
            LineEnding = Beginning
            ' VB's And does not short-circuit, so GetLineFromCharIndex is also evaluated when
            ' LineEnding reaches TextLength.
            Do While (MyBase.GetLineFromCharIndex(LineEnding) = CurrentLine And LineEnding < MyBase.TextLength)
                LineEnding += 1
            Loop
            Return Me.Text.Substring(Beginning, LineEnding - Beginning)
        End Get
    End Property
#End Region

#Region " BPW_String LineLength property "
    Public ReadOnly Property LineLength() As Integer
        Get
            ' Measures the same text that Line returns.
            Return Me.Line.Length
        End Get
    End Property
#End Region

#Region " BPW_String LineNumber property "
    Public Property LineNumber() As Integer
        Get
            ' Returns the zero-based line of the caret, as reported by TextBoxAPIHelper.
            Return TextBoxAPIHelper.GetLineFromCharIndex(Me, Me.SelectionStart)
        End Get
        Set(ByVal value As Integer)
            ' must be between zero and number of lines in text
            If value < 0 Or value >= Me.Lines Then
                ' The valid range is 0 to Lines-1. With 3 lines, values 0, 1 and 2 are accepted
                ' and 3 is reported as an error.
                WidgetManagement.Report_Error(Errors.STRING_VALUE_ERROR)
            Else
                ' Moves the caret to the first character of the target line and scrolls it into
                ' view.
                Me.SelectionStart = TextBoxAPIHelper.GetLineIndex(Me, value)
                Me.ScrollToCaret()
            End If
        End Set
    End Property
#End Region

#Region " BPW_String Lines property "
    ' number of lines in the text
    Public Shadows ReadOnly Property Lines() As Integer
        Get
            ' Shadows the base string array with its length. Code in this class that needs the
            ' actual lines uses MyBase.Lines.
            Return MyBase.Lines.Length
        End Get
    End Property
#End Region

#Region " BPW_String maxlength property "
    Public Property MaximumLength() As Integer
        Get
            Return MyBase.MaxLength
        End Get
        Set(ByVal value As Integer)
            ' Values above 65535 are rejected and the current limit stays in place.
            If value > c_MaxTextLength Then
                WidgetManagement.Report_Error(Errors.STRING_VALUE_ERROR)
            Else
                MyBase.MaxLength = value
            End If
        End Set
    End Property
#End Region

#Region " BPW_String modified property "
    Public Overloads Property Modified() As Boolean
        Get
            ' Passes straight through to the base flag, which the TextBox maintains as text is
            ' edited.
            Return MyBase.Modified
        End Get
        Set(ByVal value As Boolean)
            MyBase.Modified = value
        End Set
    End Property
#End Region

#Region " BPW_String multiline property "
    Public Overrides Property Multiline() As Boolean
        Get
            Return MyBase.Multiline
        End Get
        Set(ByVal value As Boolean)
            ' The DockChanged handler also reads Multiline to decide whether to add height.
            MyBase.Multiline = value
            ' Mono keeps WordWrap only while the box is multi-line, so AutoScroll's choice is set again.
            Me.WordWrap = Not m_AutoScroll
        End Set
    End Property
#End Region
#Region " BPW_String paste property "
    Public WriteOnly Property Paste() As Boolean
        Set(ByVal value As Boolean)
            ' Pastes the clipboard text at the caret, replacing any selection; the assigned value
            ' is ignored.
            MyBase.Paste()
        End Set
    End Property
#End Region

#Region " BPW_String PasswordCharacter Property "
    Public Property PasswordCharacter() As String
        Get
            Return Me.PasswordChar.ToString
        End Get
        Set(ByVal value As String)
            ' Strings longer than one character are rejected; an empty string clears the
            ' password character; otherwise the first character becomes the password character.
            If value.Length > 1 Then
                WidgetManagement.Report_Error(Errors.STRING_VALUE_ERROR)
            ElseIf value.Length = 0 Then
                ' Nothing converts to Chr(0) for a Char, which turns masking off.
                Me.PasswordChar = Nothing
            Else
                ' Only reached for a one-character string, so value(0) is that character.
                Me.PasswordChar = value(0)
            End If
        End Set
    End Property
#End Region

#Region " BPW_String pen property "
    ''' <summary>
    ''' Pen is the host's name for ForeColor. The converter and editor attributes control how it is
    ''' displayed and edited in a property grid.
    ''' </summary>
    <TypeConverter(GetType(WidgetControl.ColorNameTypeConverter)), CategoryAttribute("Appearance"), Editor(GetType(WidgetControl.PhysicalPenColorUITypeEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Overloads Property Pen() As Color
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return MyBase.ForeColor
        End Get
        <System.Diagnostics.DebuggerStepThrough()> Set(ByVal Value As Color)
            MyBase.ForeColor = Value
        End Set
    End Property
#End Region

#Region " BPW_String ReadFile Property "
    ' inserts a file at the current cursor position
    Public WriteOnly Property ReadFile() As String
        Set(ByVal value As String)
            ' Reads the whole file with the system's default ANSI encoding and inserts it at the
            ' caret. Any failure to open or read the file is reported as W_BAD_FILENAME, and the
            ' Finally block closes the reader either way.
            Dim StreamReader As TextReader = Nothing

            Try
                StreamReader = New StreamReader(value, System.Text.Encoding.Default)
                ' Clearing the selection length first makes the insert happen at the caret instead
                ' of replacing selected text.
                Me.SelectionLength = 0
                Dim FileContents As String = StreamReader.ReadToEnd
                ' Assigning SelectedText changes Text, so the TextChanged handler logs a KEYSTROKE
                ' and rechecks the scrollbars.
                Me.SelectedText = FileContents

            Catch ex As Exception
                WidgetManagement.Report_Error(Errors.W_BAD_FILENAME)
            Finally
                If StreamReader IsNot Nothing Then
                    StreamReader.Close()
                End If
            End Try
        End Set
    End Property
#End Region

#Region " BPW_String rows property "
    Public Property Rows() As Integer
        Get
            ' The row count is stored through WidgetSharedLibrary; Initialize sets it to 1.
            Return WidgetSharedLibrary.DialogRows(Me)
        End Get
        Set(ByVal Value As Integer)
            WidgetSharedLibrary.DialogRows(Me) = Value
        End Set
    End Property
#End Region

#Region " BPW_String Scrollbars property "
    ''' <summary>
    ''' Read only by CheckForScrollbars. Setting it does not recompute anything; the scrollbars
    ''' change on the next text or client-size change.
    ''' </summary>
    Private m_showScrollbarsAutomatically As Boolean = False
    Public Shadows Property Scrollbars() As Boolean
        Get
            Return m_showScrollbarsAutomatically
        End Get
        Set(ByVal value As Boolean)
            m_showScrollbarsAutomatically = value
        End Set
    End Property

#End Region
#Region " BPW_String search property "
    Public WriteOnly Property Search() As String
        Set(ByVal value As String)
            Dim location As Integer
            ' Finds the first match counting from the start of the text, using String.IndexOf's
            ' culture-sensitive comparison. Example: searching "hello world" for "wor" selects
            ' from index 6 with length 3.
            location = MyBase.Text.IndexOf(value)
            If location <> -1 Then ' IndexOf returns -1 if not found
                Me.SelectionStart = location
                MyBase.SelectionLength = value.Length
            Else
                ' A missing match leaves the selection unchanged and reports an error through
                ' Report_Error.
                WidgetManagement.Report_Error(Errors.STRING_TOO_LONG)
            End If
        End Set
    End Property
#End Region

#Region " BPW_String selection property "
    ' get or replace what is currently selected (the highlighted portion of text)
    Public Overloads Property Selection() As String
        Get
            ' Reads the selected text and, on set, replaces it, which raises TextChanged.
            Return MyBase.SelectedText
        End Get
        Set(ByVal value As String)
            MyBase.SelectedText = value
        End Set
    End Property
#End Region

#Region " BPW_String selection_length property "
    Public Overrides Property SelectionLength() As Integer
        Get
            Return MyBase.SelectionLength
        End Get
        Set(ByVal value As Integer)
            ' A negative length is reported and the current selection length is kept.
            If value < 0 Then
                WidgetManagement.Report_Error(Errors.STRING_VALUE_ERROR)
            Else
                MyBase.SelectionLength = value
            End If
        End Set
    End Property
#End Region
#Region " BPW_String text_length property "
    Public Overrides ReadOnly Property TextLength() As Integer
        Get
            ' KeyPress compares the caret against this value to decide whether overtype can apply.
            Return MyBase.TextLength
        End Get
    End Property
#End Region

#Region " BPW_String value property "

    ' Polymorphic Value property to handle both strings and arrays of strings
    Public Property Value() As StringOrStringArray
        Get
            ' The getter fills both forms: s holds the whole text and a holds the base line array.
            Dim t As New StringOrStringArray("")
            t.s = Me.Text()
            t.a = MyBase.Lines
            Return t

        End Get
        Set(ByVal value As StringOrStringArray)
            ' The setter branches on value.t. A string is assigned as-is; anything else is handled
            ' as an array.
            If value.t Is GetType(String) Then ' if setting with string, easy
                Me.Text() = value.s
            Else ' Must be string array
                ' A multiline box takes the array as its lines, but more than 32767 lines are
                ' reported and nothing changes. A single-line box keeps only the last element; for
                ' example, {"a","b","c"} gives "c". An empty array clears the text.
                If MyBase.Multiline Then
                    If value.a.Length > c_MaxNumLines Then
                        WidgetManagement.Report_Error(Errors.STRING_VALUE_ERROR)
                        Exit Property
                    End If
                    MyBase.Lines = value.a
                ElseIf value.a.Length = 0 Then
                    Me.Text() = ""
                Else
                    Me.Text() = value.a(value.a.Length - 1) 'set value to the text property of the last value in the array
                End If
            End If
            ' There is an undocumented 32kb limit on TextBox text.
            If Me.Text.Length > c_MaxTextLength Then
                WidgetManagement.Report_Error(Errors.STRING_VALUE_ERROR)
            End If
        End Set
    End Property

    Public Property S_TEXT() As String
        Get
            ' String view of Value; the setter wraps the string so that Value takes its string
            ' branch.
            Return Me.Value.s
        End Get
        Set(ByVal value As String)
            Me.Value() = New StringOrStringArray(value)
        End Set

    End Property

    Public Property A_TEXT() As String()
        Get
            ' Array view of Value; the setter wraps the array so that Value takes its array
            ' branch.
            Return Me.Value.a
        End Get
        Set(ByVal value As String())
            Me.Value() = New StringOrStringArray(value)
        End Set
    End Property
#End Region
#Region " BPW_String vertscroll property "
    Public WriteOnly Property VerticalScroll() As Integer
        Set(ByVal value As Integer)
            ' The value counts lines. It is multiplied by the font height from CustomDrawing
            ' before being passed to TextBoxAPIHelper.
            TextBoxAPIHelper.ScrollVertically(Me, value * WidgetControl.CustomDrawing.FontHeight(Me, Me.Font))
        End Set
    End Property
#End Region

#Region " BPW_String write_file property "
    ' Write the entire dialog text to value - was WriteFile
    Public WriteOnly Property Writefile() As String
        Set(ByVal value As String)
            Dim StreamWriter As TextWriter = Nothing
            Try
                ' StreamWriter(path) overwrites any existing file and writes UTF-8, whereas
                ' ReadFile reads with Encoding.Default. Open or write failures are reported as
                ' W_BAD_FILENAME, and the writer is closed in Finally.
                StreamWriter = New StreamWriter(value)
                StreamWriter.Write(MyBase.Text)
            Catch ex As Exception
                WidgetManagement.Report_Error(Errors.W_BAD_FILENAME)
            Finally
                If StreamWriter IsNot Nothing Then
                    StreamWriter.Close()
                End If
            End Try
        End Set
    End Property
#End Region

#End Region

#Region "Support for BPW events"

    ''' <summary>
    ''' Codes passed to BPW_log_event together with the matching event names DONE, KEYSTROKE and
    ''' RETURN.
    ''' </summary>
    Const EVENT_DONE As Integer = 0
    Const EVENT_KEYSTROKE As Integer = 1
    Const EVENT_RETURN As Integer = 2

    Private Sub WString_DockChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.DockChanged
        ' Applies only to single-line boxes docked to fill in a parent (Undo and Paste set Dock
        ' first). Their height is increased by the parent's title bar height.
        If Not Multiline AndAlso Me.Dock = DockStyle.Fill AndAlso Me.Parent IsNot Nothing Then
            ' Me.Height here is this class's property, so the new value goes to
            ' WidgetSharedLibrary.DialogHeight. MyBase.Height is the TextBox's own height.
            Me.Height = Convert.ToInt16(MyBase.Height + WidgetSharedLibrary.GetTitlebarHeight(Me.Parent))
        End If
    End Sub

    Private Sub WString_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) _
    Handles MyBase.KeyDown
        ' kick off keystroke event
        If e.KeyCode = Keys.Enter Then
            ' KeyDown never sets Handled, so Enter and the other keys still reach the base TextBox
            ' after this handler runs.
            If m_PassEvents Then WidgetManagement.BPW_log_event(Me, EVENT_RETURN, "RETURN")
        ElseIf e.KeyCode = Keys.Escape Then
            InsertESCChar()
        ElseIf e.KeyCode = Keys.Insert Then
            ' Only the flag changes here; the actual overwriting happens in KeyPress and in
            ' TypeoverChar.
            m_InsertMode = Not m_InsertMode
        ElseIf e.KeyCode = Keys.F1 Then
            If WidgetManagement.ShowContextHelpOnF1 Then
                ' Help is shown only when WidgetManagement enables F1 help.
                WidgetSharedLibrary.ShowContextHelp(Me, WidgetName)
            End If
        End If
    End Sub

    Private Sub InsertESCChar()
        ' Known problem: pressing Escape in Insert mode on a single-line string with clip disabled
        ' raises a RETURN event. Pressing Escape in overtype mode doesn't because the textbox
        ' size doesn't change by the ESC character being put in.

        If m_InsertMode Then
            ' Escape is written into the text as character 27 in the current editing mode.
            InsertChar(Chr(27))
        Else
            TypeoverChar(Chr(27))
        End If

        ' To avoid the ESC key dismissing the dialog, preserve the cursor position (yuck)
        Dim spot As Integer = Me.SelectionStart

        Me.SelectionStart = spot

    End Sub

    ''' <summary>
    ''' Rebuilds the text as prefix + character + the text after the selection, so any selection is
    ''' replaced. Example: "abcdef" with start 2 and length 2 becomes "ab" + c + "ef", and the caret
    ''' ends at 3. Setting Text raises TextChanged, which logs a KEYSTROKE.
    ''' </summary>
    Private Sub InsertChar(ByVal character As Char)
        Dim Beginning As Integer
        Dim Length As Integer
        Dim NewText As String

        ' Insert mode: add the character to the current selection position
        Beginning = Me.SelectionStart
        Length = Me.SelectionLength ' 0 = no selection - just inserting text - >0 = typing into selection, replacing
        NewText = Me.Text.Substring(0, Beginning)
        NewText = NewText & character & Me.Text.Substring(Beginning + Length)
        Me.Text = NewText
        Me.SelectionStart = Beginning + 1 'leave the cursor after the inserted character
    End Sub

    ''' <summary>
    ''' With no selection and the caret inside the text, the character at the caret is replaced.
    ''' Example: "abc" with the caret at 1 becomes "a" + c + "c", and the caret ends at 2.
    ''' </summary>
    Private Sub TypeoverChar(ByVal character As Char)
        Dim Beginning As Integer
        Dim NewText As String
        Dim Length As Integer
        Dim TextLen As Integer

        TextLen = Me.Text.Length
        Beginning = Me.SelectionStart
        Length = Me.SelectionLength
        If Length > 0 OrElse Beginning = TextLen Then
            ' overtype mode - replace selection with incoming character
            ' An alternative way to do this would be to just increment the selection position, and let
            ' the base class insert the text "on top of" the current selection - thus, we have to
            ' delete it ourselves instead

            ' Or, if at the end of the string, it's the same thing as insert
            InsertChar(character)
        Else
            ' Beginning is below TextLen on this branch, so Substring(Beginning + 1) is within
            ' range.
            NewText = Me.Text.Substring(0, Beginning)
            NewText = NewText & character & Me.Text.Substring(Beginning + 1)
            Me.Text = NewText
            Me.SelectionStart = Beginning + 1 'leave the cursor after the inserted character
        End If
    End Sub

    Private Sub WString_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) _
    Handles MyBase.KeyPress

        ' We may need to change the case of this letter:
        If Me.m_ConvertCase = CaseProcessing.ConvertCase_Upper Then
            e.KeyChar = Char.ToUpper(e.KeyChar)
        ElseIf Me.m_ConvertCase = CaseProcessing.ConvertCase_Lower Then
            e.KeyChar = Char.ToLower(e.KeyChar)
        End If

        ' implement overtype mode for the textbox - only one char at a time though...
        If Not m_InsertMode AndAlso Me.SelectionStart < Me.TextLength AndAlso Not Char.IsControl(e.KeyChar) AndAlso Me.SelectedText.Length <= 1 Then
            ' Overtype applies only in overtype mode, before the end of the text, for printable
            ' characters, and when at most one character is selected. Setting Handled stops the
            ' base from also inserting the character.
            Dim Position As Integer = Me.SelectionStart
            Dim TypeoverText As New System.Text.StringBuilder(Me.Text)

            ' Writes at SelectionStart, so when exactly one character is selected, that is the
            ' character replaced.
            TypeoverText.Chars(Me.SelectionStart) = e.KeyChar
            ' Assigning Text moves the caret, so the position is saved beforehand and restored
            ' afterwards.
            Me.Text = TypeoverText.ToString ' this repositions the cursor

            Me.SelectionStart = Position + 1 'position the cursor after the newly inserted text
            e.Handled = True
        End If

        ' if the autoscroll property is false, remove as necessary to prevent scrolling
        ' (don't kill the backspace key or other control characters)
        If Not m_AutoScroll And Not MyBase.Multiline And Not Char.IsControl(e.KeyChar) Then
            ' KeyPress runs before the base inserts the character, so the trimming below measures
            ' and shortens the existing text. The new character is inserted afterwards.
            Dim CaretPosition As Integer = Me.SelectionStart

            ' vars for text size
            Dim text_graphics As Graphics = Me.CreateGraphics
            ' The text is measured with GDI+ MeasureString in this control's font.
            Dim textsize As SizeF = text_graphics.MeasureString(Me.Text, Me.Font)

            Me.SuspendLayout()
            ' over the width of the CLIENT portion (not including scrollbars - use clientsize)
            ' must trim one char at a time from the end - Size values in small increments occasionally don't effect textsize
            While CInt(textsize.Width) > Me.ClientSize.Width
                ' Removes one trailing character at a time until the measured width fits the
                ' client width. Example: text measuring 130 pixels in a 120-pixel client area
                ' loses characters from the end until it measures 120 or less.
                Me.Text = Me.Text.Remove(Me.Text.Length - 1, 1)
                textsize = text_graphics.MeasureString(Me.Text, Me.Font)
            End While
            ' The Graphics object from CreateGraphics is released here.
            text_graphics.Dispose()

            ' have to reset the selection because remove resets it
            Me.SelectionStart = CaretPosition
            ' Resumes the layout suspended before the trimming loop.
            Me.ResumeLayout()
        End If
    End Sub

    Private Sub WString_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles MyBase.LostFocus
        ' No DONE event is logged while WidgetManagement reports InDescructon.
        If WidgetManagement.InDescructon Then Exit Sub
        ' any input device losing the focus means that data has been "entered" ...
        ' for strings, the value will definitely be "changed"
        If m_PassEvents Then WidgetManagement.BPW_log_event(Me, EVENT_DONE, "DONE")
    End Sub

    Private Sub WString_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
    Handles MyBase.MouseClick
        ' A right click shows help only when WidgetManagement enables it; other buttons are
        ' ignored.
        If e.Button = MouseButtons.Right Then
            If WidgetManagement.ShowContextHelpOnRightClick Then
                WidgetSharedLibrary.ShowContextHelp(Me, WidgetName)
            End If
        End If
    End Sub

    Private Sub WString_TextChanged(ByVal sender As Object, ByVal e As EventArgs) _
    Handles MyBase.TextChanged
        ' raising the "keystroke" event here works better than the keydown event
        ' because this catches all the changes to the text not just the ones that
        ' occur from a keydown.
        If m_PassEvents Then WidgetManagement.BPW_log_event(Me, EVENT_KEYSTROKE, "KEYSTROKE")

        ' Every text change both logs a KEYSTROKE and rechecks the scrollbars.
        CheckForScrollbars()
    End Sub

    Private Sub WString_ClientSizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ClientSizeChanged
        ' A resize can change whether the text fits, so the scrollbar check runs again.
        CheckForScrollbars()
    End Sub

    Private m_InCheckForScrollbars As Boolean
    ''' <summary>
    ''' Runs only while the Scrollbars property is true; otherwise the base ScrollBars setting is
    ''' left as it is. Changing MyBase.ScrollBars changes ClientSize, which raises ClientSizeChanged
    ''' and calls back into this method. m_InCheckForScrollbars stops that nested call from measuring and
    ''' switching again.
    ''' </summary>
    Private Sub CheckForScrollbars()
        If Me.Scrollbars = True Then
            If m_InCheckForScrollbars = True Then Exit Sub
            m_InCheckForScrollbars = True 'prevents recursive calls
            ' Measures the whole text with TextRenderer. A vertical bar is needed when the client
            ' height is below the text height plus the font size in points; for example, a height
            ' of 60 with a 9-point font needs a vertical bar below 69. A horizontal bar is needed
            ' when the client width is below the text width.
            Dim sz As Size = TextRenderer.MeasureText(MyBase.Text, MyBase.Font)
            Dim VertRequired As Boolean = Me.ClientSize.Height < (sz.Height + MyBase.Font.Size)
            Dim horzRequired As Boolean = Me.ClientSize.Width < sz.Width
            ' The two tests map to Both, None, Vertical or Horizontal.
            If VertRequired And horzRequired Then
                MyBase.ScrollBars = System.Windows.Forms.ScrollBars.Both
            ElseIf Not VertRequired And Not horzRequired Then
                MyBase.ScrollBars = System.Windows.Forms.ScrollBars.None
            ElseIf VertRequired And Not horzRequired Then
                MyBase.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
            Else
                MyBase.ScrollBars = System.Windows.Forms.ScrollBars.Horizontal
            End If
            ' Cleared once the switch is done, so the next real change is measured again.
            m_InCheckForScrollbars = False
        End If
    End Sub

    ''' <summary>
    ''' Browsable(False) makes FilterProperties drop Name even though it is listed. The getter
    ''' copies a non-empty Site name into the base Name, and the setter writes both the base Name
    ''' and the Site name.
    ''' </summary>
    <Browsable(False)> _
Public Overloads Property Name() As String
        Get
            If Me.Site IsNot Nothing Then
                If Not String.IsNullOrEmpty(Me.Site.Name) Then
                    MyBase.Name = Me.Site.Name
                End If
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
#End Region


End Class
