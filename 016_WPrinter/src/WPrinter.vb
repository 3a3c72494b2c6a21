Imports WidgetControl
Imports System.Text
Imports System.ComponentModel
''' <summary>
''' This is a read-only RichTextBox acting as a printer window. Lines are stored LF-separated,
''' CurrentLine is 1-based with 0 meaning no line, and the buffer holds at most TotalLines
''' lines, dropping the oldest first.
''' </summary>
<ToolboxBitmap(GetType(PrintDialog))> _
<Designer(GetType(PrinterControlDesigner))> _
Public Class WPrinter
    Inherits RichTextBox
    Implements System.ComponentModel.ICustomTypeDescriptor
    Implements IWidget
    Implements IGenericAttributes
    Implements IDialogAttributes
#Region "TemporaryCoding"
    Private m_DefBackColor As Color
    Private m_DefForeColor As Color

#End Region


#Region "NoDocCoding"

#Region "FrameState"
    ' ----------------------------------------------------------------------------
    ' This area implements persistence within the Publisher DE Form Editor
    ' ----------------------------------------------------------------------------
    Const Bufsize As Integer = 32767

    Private m_ID As Short = 0

    Public Property ID As Short Implements WidgetControl.IWidget.ID
        Get
            Return m_ID
        End Get
        Set(ByVal value As Short)
            m_ID = value
        End Set
    End Property
    Private m_SysID As Short = 0

    Public Property SysID As Short Implements WidgetControl.IWidget.SysID
        Get
            Return m_SysID
        End Get
        Set(ByVal value As Short)
            m_SysID = value
        End Set
    End Property
    Private m_hFont As IntPtr = IntPtr.Zero

    Private Declare Function HideCaret Lib "user32" Alias "HideCaret" (ByVal hWnd As IntPtr) As Integer


#End Region  'FrameState

#Region "Attributes"

    ' ----------------------------------------------------------------------------
    '	This section lists all properties available to the developer
    ' ----------------------------------------------------------------------------
    Public Property Attribute(ByVal attributeName As String) As Object Implements WidgetControl.IWidget.Attribute
        Get
            Return WidgetSharedLibrary.Attribute(Me, attributeName)
        End Get
        Set(ByVal value As Object)
            WidgetSharedLibrary.Attribute(Me, attributeName) = value
        End Set
    End Property

    Public ReadOnly Property AttributeType(ByVal attributeName As String) As System.Type Implements WidgetControl.IWidget.AttributeType
        Get
            Return WidgetSharedLibrary.AttributeType(Me, attributeName)
        End Get
    End Property

    Public ReadOnly Property HasAttribute(ByVal attributeName As String) As Boolean Implements WidgetControl.IWidget.HasAttribute
        Get
            Return WidgetSharedLibrary.HasAttribute(Me, attributeName)
        End Get
    End Property

    ''' <summary>
    ''' FilterProperties uses this list to decide what the designer shows, and PropertyNames
    ''' returns it.
    ''' </summary>
    Private VisibleProperties As String() = New String() {
   "Background", "Border", "FontSize", "Height", "HelpFile", _
   "HelpTopic", "InsideHeight", "InsideWidth", "StackingOrder", "UserData", _
   "Version", "Width", "X", "Y", "Maximizable", "Minimizable", _
   "Movable", "Resizable", "SystemMenu", "SystemMenuCount", "SystemMenuEvent", _
   "Title", "Closeable", "Columns", "CurrentText", "DisplayText", _
   "HiddenLines", "HighlightCurrent", "LineWrap", "Pen", "Rows", _
   "Text", "TopLine", "Visible", "Location", "Size", "Name"}

    Private m_border As Boolean = True
    Private m_helpFile As String = ""
    Private m_helpTopic As String = ""
    Private m_userData As String = ""
    Private Const m_Version As String = "10.0"
    Private m_Visible As Boolean = True
#End Region  'Attributes

#Region "Methods"

    ' ----------------------------------------------------------------------------
    '	The following statement indicates if a widget will "realize" or create a 
    '	separate window.  Some widgets may create a window even though they are not
    '	designed to do so, therefore make sure to configure this shared statement
    '	properly.  Otherwise you event logic may fail.
    ' ----------------------------------------------------------------------------

    Public Shared ReadOnly Property CreatesWindow As Boolean
        Get
            Return True
        End Get
    End Property

    ' ----------------------------------------------------------------------------
    '	This function finalizes the creation process for this widget.  All methods
    '	here were originally implemented inside the InitializeComponent() function
    '	inside the Form.Designer.vb file.  Now that InitializeComponent() cannot be 
    '	altered, the following function will be called instead.
    ' ----------------------------------------------------------------------------

    Public Sub Initialize() Implements IWidget.Initialize
        ' ReadOnly means text changes only through the properties below, which keep the line
        ' buffer and highlight consistent.
        Me.ReadOnly = True
        MyBase.Multiline = True
        Me.ScrollBars = RichTextBoxScrollBars.Both
        Me.WordWrap = False
        Me.HideSelection = False
        Me.Lines = New String() {""}
        Me.BorderStyle = Windows.Forms.BorderStyle.FixedSingle

        ' ---- TEMP CODING ----
        m_DefBackColor = MyBase.DefaultBackColor
        ' UnHiliteLine restores these default colours, not the current Background or Pen.
        m_DefForeColor = MyBase.DefaultForeColor

        Title = "Printer"
        Rows = 16
        ' This sets the line capacity. When appends and inserts exceed it, they drop the
        ' oldest lines.
        TotalLines = Bufsize
        Columns = 50

        ' ---- END OF CODE ----
    End Sub

    Private ReadOnly Property ImmediateParentForm() As Form
        Get
            Return Me.FindForm()
        End Get
    End Property

    Public Function AddToParent(ByVal parent As Object) As WidgetControl.Errors _
      Implements WidgetControl.IWidget.AddToParent
        ' This widget cannot be nested, so the request is always refused.
        Return Errors.ERR_BPLUS_NOTIMPLEMENTED
    End Function

    Public Shared ReadOnly Property WidgetName As String
        Get
            Return "Printer"
        End Get
    End Property

    Public ReadOnly Property PropertyNames() As System.String() Implements WidgetControl.IWidget.PropertyNames
        Get
            Return VisibleProperties
        End Get
    End Property

#End Region  ' Methods

#Region "Font"

    Public Property FONTS() As String
        Get
            Return WidgetManagement.WidgetGetFontSpec(m_hFont)
        End Get
        Set(ByVal Value As String)
            Dim rhFont As IntPtr
            ' The current handle goes in, and the handle WidgetCreateFont returns is kept,
            ' because the getter reads the font spec from m_hFont. Setting Font directly
            ' leaves m_hFont unchanged.
            rhFont = m_hFont
            Me.Font = WidgetManagement.WidgetCreateFont(Value, rhFont)
            m_hFont = rhFont
        End Set
    End Property
    Public Property FontSize() As String
        Get
            Return FONTS
        End Get
        Set(ByVal Value As String)
            FONTS = Value
        End Set
    End Property


    Public Overrides Property Font() As System.Drawing.Font
        Get
            Return MyBase.Font
        End Get
        Set(ByVal Value As System.Drawing.Font)
            MyBase.Font = Value
        End Set
    End Property
#End Region  'Font

#Region "FilterProperties"
    '-----------------------------------------------------------------------
    '	FilterProperties is used to remove the unwanted properties of the
    '	base class, and replace them with the properties needed for this
    '	control.  Only those properties listed above will show up in the
    '	property window.
    '-----------------------------------------------------------------------

    Private Function FilterProperties(ByVal pdc As PropertyDescriptorCollection) As PropertyDescriptorCollection
        ' Only names listed in VisibleProperties that are also browsable reach the property
        ' grid. A new designer property must be added to that list with its exact case.
        Dim propList As New List(Of String)
        Dim propName As String
        For Each propName In VisibleProperties
            propList.Add(propName)
        Next
        Dim newPdc As New PropertyDescriptorCollection(New PropertyDescriptor() {})
        Dim pd As PropertyDescriptor
        For Each pd In pdc
            ' Contains compares descriptor instances, so the same descriptor is never added
            ' twice.
            If propList.Contains(pd.Name) AndAlso pd.IsBrowsable AndAlso Not newPdc.Contains(pd) Then
                newPdc.Add(pd)
            End If
        Next
        Return newPdc
    End Function
    Public Function GetAttributes() As System.ComponentModel.AttributeCollection _
        Implements System.ComponentModel.ICustomTypeDescriptor.GetAttributes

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

    Public Function GetProperties(ByVal attributes() As System.Attribute) As System.ComponentModel.PropertyDescriptorCollection Implements _
        System.ComponentModel.ICustomTypeDescriptor.GetProperties

        Return FilterProperties(TypeDescriptor.GetProperties(Me, attributes, True))
    End Function

    Public Function GetProperties() As System.ComponentModel.PropertyDescriptorCollection Implements _
        System.ComponentModel.ICustomTypeDescriptor.GetProperties

        Return FilterProperties(TypeDescriptor.GetProperties(Me, True))
    End Function

    Public Function GetPropertyOwner(ByVal pd As System.ComponentModel.PropertyDescriptor) As Object Implements _
        System.ComponentModel.ICustomTypeDescriptor.GetPropertyOwner

        Return Me
    End Function
#End Region  ' FilterProperties

#Region "PropertyHiding"


#End Region  ' PropertyHiding

#Region "Region_10"
    ' ----------------------------------------------------------------------------
    ' This regions lists all properties versioned 1.0
    ' ----------------------------------------------------------------------------


    Public Property Background() As System.Drawing.Color Implements WidgetControl.IGenericAttributes.Background
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            MyBase.BackColor = value
        End Set
    End Property

    Public Property Border() As Boolean Implements WidgetControl.IGenericAttributes.Border
        Get
            ' Only FixedSingle counts as a border. Any other style reads as False.
            Return Me.BorderStyle = Windows.Forms.BorderStyle.FixedSingle
        End Get

        Set(ByVal value As Boolean)
            If value Then
                Me.BorderStyle = Windows.Forms.BorderStyle.FixedSingle
            Else
                Me.BorderStyle = Windows.Forms.BorderStyle.None
            End If
        End Set
    End Property


    Public Property Focus() As Boolean Implements WidgetControl.IGenericAttributes.Focus
        Get
            Return MyBase.Focused
        End Get
        Set(ByVal value As Boolean)
            Dim cf As ContainedForm = TryCast(ImmediateParentForm, ContainedForm)
            If (cf IsNot Nothing) Then
                ' Setting ApplicationFocus will manipulate the .Focused property of its parent (which is this object)
                cf.ApplicationFocus = (Not value)
            End If

            ' Show the application if the user hides the dialog.  When one widget gets focus, make sure that all other
            ' applications do not have focus (i.e. they aren't showing).
            If (Not value) Then
                ImmediateParentForm.Show()
                MyBase.Focus()
            Else
                ImmediateParentForm.Hide()
                ' The ImmediateParentForm is a widget form.  Set the focus to the HT basic window so keyboard input works.
                WidgetManagement.BPW_FocusHTBasicWindow()
            End If
        End Set
    End Property

    Public Property Height() As Integer Implements WidgetControl.IGenericAttributes.Height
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

    Public Property HelpTopic() As String Implements WidgetControl.IGenericAttributes.HelpTopic
        Get
            Return m_helpTopic
        End Get
        Set(ByVal value As String)
            m_helpTopic = value
        End Set
    End Property

    Public ReadOnly Property InsideHeight() As Integer Implements WidgetControl.IGenericAttributes.InsideHeight
        Get
            Dim iHeight As Integer = Me.ClientSize.Height

            If (WidgetSharedLibrary.IsLevel0Widget(Me)) Then
                iHeight = ImmediateParentForm.ClientSize.Height
            End If

            Return iHeight
        End Get
    End Property

    Public ReadOnly Property InsideWidth() As Integer Implements WidgetControl.IGenericAttributes.InsideWidth
        Get
            Dim iWidth As Integer = Me.ClientSize.Width

            If (WidgetSharedLibrary.IsLevel0Widget(Me)) Then
                iWidth = ImmediateParentForm.ClientSize.Width
            End If

            Return iWidth
        End Get
    End Property

    Public Property RestoreScreen() As Boolean Implements WidgetControl.IGenericAttributes.RestoreScreen
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Public Property StackingOrder() As Integer Implements WidgetControl.IGenericAttributes.StackingOrder
        Get
            ' With no parent the default Integer 0 is returned and the setter does nothing.
            If Not MyBase.Parent Is Nothing AndAlso Not MyBase.Parent.Controls Is Nothing Then
                Return MyBase.Parent.Controls.IndexOf(Me)
            End If

            Return 0
        End Get

        Set(ByVal value As Integer)
            If Not MyBase.Parent Is Nothing Then
                MyBase.Parent.Controls.SetChildIndex(Me, value)
            End If
        End Set
    End Property

    Public Property UserData() As String Implements WidgetControl.IGenericAttributes.UserData
        Get
            Return m_userData
        End Get
        Set(ByVal value As String)
            m_userData = value
        End Set
    End Property

    Public ReadOnly Property Version() As String Implements WidgetControl.IGenericAttributes.Version
        Get
            Return m_Version
        End Get
    End Property

    Public Property Visible() As Boolean Implements WidgetControl.IGenericAttributes.Visible
        Get
            ' In design mode only the flag is stored, so the designer keeps showing the
            ' control.
            If Me.DesignMode Then Return m_Visible Else Return MyBase.Visible
        End Get
        Set(ByVal value As Boolean)
            m_Visible = value
            If Not (Me.DesignMode) Then
                WidgetSharedLibrary.Visible(Me) = value
            End If
        End Set
    End Property

    Public Property Width() As Integer Implements WidgetControl.IGenericAttributes.Width
        Get
            Return WidgetSharedLibrary.DialogWidth(Me)
        End Get
        Set(ByVal value As Integer)
            WidgetSharedLibrary.DialogWidth(Me) = value
        End Set
    End Property

    Public Shadows Property Size() As Size
        Get
            ' This reports the dialog size through Width and Height rather than the control
            ' size.
            Return New Size(Me.Width, Me.Height)
        End Get
        Set(ByVal value As Size)
            Me.Width = value.Width
            Me.Height = value.Height
        End Set
    End Property

    Public Property X() As Integer Implements WidgetControl.IGenericAttributes.X
        Get
            Return WidgetSharedLibrary.DialogX(Me)
        End Get
        Set(ByVal value As Integer)
            WidgetSharedLibrary.DialogX(Me) = value
        End Set
    End Property

    Public Property Y() As Integer Implements WidgetControl.IGenericAttributes.Y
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
        Set(ByVal value() As String)
            WidgetSharedLibrary.SystemMenu(Me) = value
        End Set
    End Property

    Public Property S_SYS_MENU() As String Implements WidgetControl.IDialogAttributes.S_SYS_MENU
        Get
            ' This returns the first menu entry, or an empty string when the menu is empty.
            ' Setting it replaces the menu with that one entry.
            If SystemMenu.Length = 0 Then
                Return String.Empty
            Else
                Return SystemMenu(0)
            End If
        End Get
        Set(ByVal value As String)
            Dim lstParam As New Generic.List(Of String)
            lstParam.Add(value)
            SystemMenu = lstParam.ToArray()
        End Set
    End Property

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

    'Unhighlight line with specified 0 based index
    Private Sub UnHiliteLine(ByVal line As Integer)

        ' This does nothing while HighlightCurrent is off, or for index -1, which means there
        ' is no current line. The line must exist, because Lines(line) is read.
        If HighlightCurrent Then
            If line < 0 Then Return

            Me.SelectionStart = GetFirstCharIndexOfLine(line)
            Me.SelectionLength = Me.Lines(line).Length
            Me.SelectionBackColor = m_DefBackColor
            Me.SelectionColor = m_DefForeColor
            ' Colouring works through a selection, so SelectionLength is collapsed to 0
            ' afterwards so the line does not appear selected.
            Me.SelectionLength = 0
        End If

    End Sub

    'Highlight line with specified 0 based index
    Private Sub HiliteLine(ByVal line As Integer)

        ' This follows the same rules as UnHiliteLine. Only the colours differ.
        If HighlightCurrent Then
            If line < 0 Then Return

            Me.SelectionStart = GetFirstCharIndexOfLine(line)
            Me.SelectionLength = Me.Lines(line).Length
            Me.SelectionBackColor = Color.RoyalBlue
            Me.SelectionColor = Color.White
            Me.SelectionLength = 0
        End If

    End Sub

#Region "Line api wrappers"

    'get the 0-based line number from a character index in the text
    Private Function GetLineFromCharIdx(ByVal charIndex As Integer) As Integer
        'Number of chars with carriage returns
        Dim textLines() As String = Me.Lines
        Dim totalChars As Integer = 0
        If textLines.Length > 0 Then
            For i As Integer = 0 To textLines.Length - 1
                totalChars += textLines(i).Length + 1
                If charIndex < totalChars Then
                    Return i
                End If
            Next
        End If
        Return totalChars
    End Function

    ' Get character index of line from line number
    Private Function GetFirstCharIndexOfLine(ByVal line As Integer) As Integer
        Dim aLines() As String = Me.Lines
        Dim charIdx As Integer = 0

        If line > 0 Then
            Dim idx As Integer
            For idx = 0 To line - 1
                charIdx += aLines(idx).Length + 1
            Next
        End If
        Return charIdx
    End Function

    'get the index of the first character on the line containing a given character index
    'walk back the index from the given character until you reach a break (or start of string)
    Private Function GetFirstCharIndex(ByVal startIndex As Integer) As Integer
        Dim lineStartIdx As Integer = startIndex

        Dim curChar As Integer
        Do While lineStartIdx > 0
            ' The base GetLineFromCharIndex counts displayed lines, so with LineWrap on it can
            ' land on a wrapped continuation. The walk steps back until the character before
            ' the line start is an LF, which is where the logical line begins.
            curChar = Me.GetFirstCharIndexFromLine(Me.GetLineFromCharIndex(lineStartIdx))
            If curChar > 0 Then
                ' There are more characters. See if we are already at the start of a line
                If MyBase.Text.Chars(curChar - 1) = vbLf Then
                    lineStartIdx = curChar
                    Exit Do
                Else
                    ' Adjust the index and try again
                    lineStartIdx = curChar - 1
                End If
            Else
                ' At the start of the first line
                lineStartIdx = 0
            End If
        Loop

        Return lineStartIdx
    End Function
#End Region  'api wrappers

#Region "Append"

    'remove the first line from the text buffer
    Private Sub TrimLine()
        ' The removal includes the first line's LF. A single remaining line has no LF, so the
        ' whole text is cleared.
        Dim lineBreak As Integer = MyBase.Text.IndexOf(vbLf, 0)
        If lineBreak > -1 Then
            'Text contains multiple lines, so just remove first line
            MyBase.Text = MyBase.Text.Remove(0, lineBreak + 1)
        Else
            'Only line of text, so remove it
            Me.Clear()
        End If
    End Sub

    'add line buffer to text buffer
    Private Sub AppendLine(ByVal line As String)
        ' The highlight helpers index into the current Lines, so any unhighlighting must
        ' happen before TrimLine shifts the lines. updLineHilite records that the highlight
        ' has to be redrawn afterwards.
        Dim curValidLines As Integer = Me.ValidLines
        Dim curLineIdx As Integer = Me.CurrentLine - 1
        Dim curTotalLines As Integer = Me.TotalLines

        Dim caretPos As Integer = 0
        Dim updLineHilite As Boolean = False
        ' Before adding a line to the buffer, remove any existing highlighting...however
        ' remember if a change is being made to the highlight.

        ' If Current line will be beyond last valid line, then unhighlight it to
        ' avoid selection errors.
        If curLineIdx = (curValidLines - 1) Then UnHiliteLine(curLineIdx) : updLineHilite = True

        'Determine if need to make room for another line
        If (curValidLines + 1) > curTotalLines Then

            If curLineIdx = 0 Then Me.UnHiliteLine(0) : updLineHilite = True
            Me.TrimLine()
            If curLineIdx > 0 Then

                ' If the current line is the last one, it was already unhighlighted above.
                If curLineIdx < (curValidLines - 1) Then
                    UnHiliteLine(curLineIdx)
                End If
                curLineIdx -= 1
                m_CurrentLine = curLineIdx + 1
                updLineHilite = True
            End If
        End If

        'Append next line of text
        Dim newText As String
        ' A leading LF is added only when text exists, so an empty buffer does not start with
        ' a blank line.
        If Me.TextLength > 0 Then
            newText = vbLf + line
        Else
            newText = line
        End If
        MyBase.AppendText(newText)
        ' HiliteLine moves SelectionStart to the highlighted line, so the caret left by
        ' AppendText is saved here and restored after highlighting.
        caretPos = Me.SelectionStart
        If updLineHilite Then HiliteLine(curLineIdx)
        Me.SelectionStart = caretPos

    End Sub

    Private Sub AppendMultiLine(ByVal newLines() As String)
        Dim curValidLines As Integer = Me.ValidLines
        Dim curlineIdx As Integer = Me.CurrentLine - 1
        Dim curTotalLines As Integer = Me.TotalLines

        Dim caretPos As Integer = 0
        Dim updLineHilite As Boolean = False
        ' If Current line will be beyond last valid line, then unhighlight it to
        ' avoid selection errors.
        If curlineIdx = (curValidLines - 1) Then UnHiliteLine(curlineIdx) : updLineHilite = True

        Dim allLines As New List(Of String)
        'Get the existing lines
        If MyBase.Text.Length > 0 Then
            ' This is skipped for empty text, because splitting an empty string would add one
            ' blank line.
            allLines.AddRange(MyBase.Text.Split(System.Convert.ToChar(vbLf)))
        End If
        'Append the new lines
        If newLines.Length > 0 Then
            allLines.AddRange(newLines)
        End If

        Dim toRemove As Integer = 0
        ' Only the oldest lines beyond TotalLines are dropped. For example, with TotalLines 5,
        ' 4 existing lines and 3 new ones, the total is 7, so toRemove is 2.
        If allLines.Count > curTotalLines Then
            toRemove = (allLines.Count - curTotalLines)
        End If
        'This line of code allows AppendText to be called for a new page (so starts showing appended text)
        If toRemove < curlineIdx Then
            ' The current line survives the removal, so it shifts up by toRemove. For example,
            ' index 3 with toRemove 2 becomes index 1.
            If Not updLineHilite Then
                UnHiliteLine(curlineIdx)
                updLineHilite = True
            End If
            curlineIdx -= toRemove
            m_CurrentLine = curlineIdx + 1
        Else
            ' The current line was removed or reached the top, so no highlight is redrawn.
            updLineHilite = False
        End If
        ' RemoveRange with a count of 0 leaves the list unchanged when the buffer is not full.
        allLines.RemoveRange(0, toRemove)
        'Build the new text
        Dim lineBuilder As New StringBuilder
        Dim lineText As String
        Dim isFirstLine As Boolean = True
        For Each lineText In allLines
            If isFirstLine Then
                lineBuilder.Append(lineText)
                isFirstLine = False
            Else
                lineBuilder.Append(ControlChars.Lf + lineText)
            End If
        Next
        MyBase.Text = lineBuilder.ToString()
        'The first line of text can be scrolled off the top of the screen, but the 
        'caret position is stil at 000 so, when appending a line, scrolled position doesn't change
        'Set caret to same start of text as rest of text in buffer
        caretPos = Me.SelectionStart
        If updLineHilite Then HiliteLine(curlineIdx)
        Me.SelectionStart = caretPos

    End Sub

#End Region

#Region "Element Attributes"

    Public Property AppendText() As WidgetControl.StringOrStringArray
        Get
            ' The last line is returned in s and every line in a.
            Dim arg As New WidgetControl.StringOrStringArray("")

            arg.a = Me.Lines

            If Me.Lines.Length > 0 Then
                arg.s = Me.Lines(Me.Lines.Length - 1)
            End If

            Return arg
        End Get

        Set(ByVal value As WidgetControl.StringOrStringArray)
            ' A plain string value appends one line. Any other value is treated as an array.
            If value.t Is GetType(String) Then
                ' Single line requests
                AppendLine(value.s)
            Else
                ' Multi-Line requests
                AppendMultiLine(value.a)
            End If
        End Set
    End Property
    Public Property APPENDSTRING() As String
        Get
            Return Me.AppendText.s
        End Get
        Set(ByVal value As String)
            Me.AppendText = New WidgetControl.StringOrStringArray(value)
        End Set
    End Property
    Public Property APPENDSTRINGARRAY() As String()
        Get
            Return Me.AppendText.a
        End Get
        Set(ByVal value As String())
            Me.AppendText = New WidgetControl.StringOrStringArray(value)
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

    Public Property Columns() As Integer
        Get
            Return WidgetSharedLibrary.DialogColumns(Me)
        End Get
        Set(ByVal value As Integer)
            WidgetSharedLibrary.DialogColumns(Me) = value
        End Set
    End Property

    Dim m_CurrentLine As Integer = 0
    Public Property CurrentLine() As Integer
        Get
            Return m_CurrentLine
        End Get
        Set(ByVal value As Integer)
            Dim tempValidLines As Integer = Me.ValidLines
            ' Check to see if the new line is a valid reference
            If value < 0 Or value = 0 And tempValidLines > 0 Or value > tempValidLines Then
                WidgetControl.WidgetManagement.Report_Error(Errors.ERR_INVALID_ARGUMENT)
                Return
            End If

            If value = m_CurrentLine Then
                ' No need to do anything here
                Return
            End If

            ' Disable highlight on the currently displayed line
            UnHiliteLine(m_CurrentLine - 1)

            ' The old line is unhighlighted before m_CurrentLine changes, because both
            ' highlight helpers work from the index they are given.
            m_CurrentLine = value
            ' Highlight text on the 0 based line
            HiliteLine(m_CurrentLine - 1)

        End Set

    End Property

    Public ReadOnly Property CurrentText() As WidgetControl.StringOrStringArray

        Get
            Dim tempLine As Integer
            Dim result As New WidgetControl.StringOrStringArray("")

            tempLine = Me.CurrentLine

            result.a = Me.Lines

            If tempLine > 0 Then
                Dim newLines As New List(Of String)(Me.Lines)
                newLines.RemoveRange(0, tempLine - 1)
                result.a = newLines.ToArray
                result.s = newLines.Item(0)
            End If

            Return result

        End Get
    End Property
    Public ReadOnly Property CURRENTSTRING() As String
        Get
            Return Me.CurrentText.s
        End Get
    End Property
    Public ReadOnly Property CURRENTSTRINGARRAY() As String()
        Get
            Dim retVal As WidgetControl.StringOrStringArray = Me.CurrentText
            If retVal.a Is Nothing Then
                Return New String() {}
            Else
                Return retVal.a
            End If
        End Get
    End Property

    'implement delete lines
    Public WriteOnly Property DeleteLines() As Integer
        Set(ByVal value As Integer)
            Dim tempValidLines As Integer = Me.ValidLines
            Dim tempLine As Integer = Me.CurrentLine
            ' Check to see if the new line is a valid reference; with no current line (0) there is
            ' nothing to delete from.
            If tempValidLines = 0 And value > 0 Or tempLine = 0 Or (tempLine - 1) + value > tempValidLines Then
                WidgetControl.WidgetManagement.Report_Error(Errors.ERR_INVALID_ARGUMENT)
                Return
            End If

            UnHiliteLine(tempLine - 1)

            Dim allLines As New List(Of String)(Me.Lines)

            'Remove the lines from the list
            allLines.RemoveRange(tempLine - 1, value)
            ' After deleting to the end, the current line moves to the new last line. In the
            ' example above it moves to 3.
            If tempLine > allLines.Count Then
                tempLine = allLines.Count
            End If
            Me.Lines = allLines.ToArray()
            m_CurrentLine = tempLine
            HiliteLine(tempLine - 1)

        End Set
    End Property

    Private m_paintEnabled As Boolean = True
    Public Property DisplayText() As Boolean
        Get
            Return m_paintEnabled
        End Get
        Set(ByVal value As Boolean)
            m_paintEnabled = value
        End Set
    End Property

    Public Property EnableClearDisp() As Boolean
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Public Property HiddenLines() As Integer
        Get
            ' This is the capacity beyond the visible rows. With the Initialize values it is
            ' 32767 - 16 = 32751.
            Return (Me.TotalLines - Me.Rows)
        End Get

        Set(ByVal value As Integer)
            If value < 0 Then
                WidgetControl.WidgetManagement.Report_Error(Errors.ERR_INVALID_ARGUMENT)
                Return
            End If

            'With the current BPW widget, highlight will unhighlight if scrolled off screen, therefore check visibility to MT
            Dim curValidLines As Integer = Me.ValidLines
            Dim scrLines As Integer = Me.Rows
            ' The capacity becomes Rows plus the hidden lines. For example, Rows 16 with a
            ' value of 4 gives 20, and a buffer of 25 lines loses its oldest 5.
            Dim newTotalLines As Integer = scrLines + value
            Me.TotalLines = newTotalLines
            If curValidLines > newTotalLines Then
                Dim curLineIdx As Integer = Me.CurrentLine - 1
                UnHiliteLine(curLineIdx)

                ' Each trimmed top line moves the current line up one so it stays on the same
                ' text.
                While curValidLines > newTotalLines
                    Me.TrimLine()
                    curLineIdx -= 1
                    curValidLines = Me.ValidLines
                End While

                If curLineIdx < 0 Then curLineIdx = 0
                HiliteLine(curLineIdx)
                m_CurrentLine = curLineIdx + 1
            End If

        End Set
    End Property

    Private m_HighlightCurrent As Boolean = False
    Public Property HighlightCurrent() As Boolean
        Get

            Return m_HighlightCurrent
        End Get
        Set(ByVal value As Boolean)
            Dim curLn As Integer = CurrentLine - 1

            ' The order differs by branch on purpose. UnHiliteLine and HiliteLine do nothing
            ' while the flag is off, so unhighlighting happens before the flag is cleared, and
            ' the flag is set before highlighting.
            If Not value Then
                UnHiliteLine(curLn)
                m_HighlightCurrent = False
            Else
                ' Force the highlight if not already on
                Me.m_HighlightCurrent = True
                HiliteLine(curLn)
            End If
        End Set
    End Property

#Region "Insert"


    ' Insert a new line into the displayed text.  Need to consider the highlighted line and the length.
    Private Sub InsertLine(ByVal line As String)
        Dim curValidLines As Integer = Me.ValidLines
        Dim curLineIdx As Integer = Me.CurrentLine - 1

        Dim tempNewLine As String
        Dim tempInsertLoc As Integer
        Dim tempCaretPos As Integer = 0
        'Remove any existing highlighting.
        UnHiliteLine(curLineIdx)

        ' A current line of 0 means there is none, so the insert goes at the top.
        If curLineIdx < 0 Then curLineIdx = 0

        'Determine if an old line needs to be removed from the start
        If ((curValidLines + 1) > Me.TotalLines) Then
            ' The trim happens before the insert position is computed, so that offset is
            ' measured on the trimmed text.
            Me.TrimLine()
            'Reposition curLineIdx, since old line at top has been removed
            If curLineIdx > 0 Then curLineIdx -= 1
        End If

        'Find the character index of the line to be inserted at
        tempInsertLoc = GetFirstCharIndexOfLine(curLineIdx)

        'Check if linebreaks are needed
        If Me.TextLength = 0 Then
            tempNewLine = line
        Else
            tempNewLine = line + vbLf
        End If

        'Insert the new line
        MyBase.Text = MyBase.Text.Insert(tempInsertLoc, tempNewLine)
        tempCaretPos = Me.SelectionStart

        If m_CurrentLine = 0 Then
            m_CurrentLine = 1
        Else
            curLineIdx += 1
            m_CurrentLine = curLineIdx + 1
        End If
        HiliteLine(curLineIdx)
        Me.SelectionStart = tempCaretPos
        Return

    End Sub

    Public WriteOnly Property InsertText() As WidgetControl.StringOrStringArray
        'Inserts text into the current line
        Set(ByVal value As WidgetControl.StringOrStringArray)
            Dim lineText As String

            ' Each array line is inserted before the current line, which then moves down. The
            ' lines therefore appear in array order above the current line.
            If value.t Is GetType(String()) Then
                For Each lineText In value.a
                    'Insert Line one at a time
                    InsertLine(lineText)
                Next
            Else
                'handle just one line
                InsertLine(value.s)
            End If

        End Set
    End Property

    Public WriteOnly Property INSERTSTRING() As String
        Set(ByVal Value As String)
            Me.InsertText = New WidgetControl.StringOrStringArray(Value)
        End Set
    End Property

    Public WriteOnly Property INSERTSTRINGARRAY() As String()
        Set(ByVal Value() As String)
            Me.InsertText = New WidgetControl.StringOrStringArray(Value)
        End Set
    End Property

#End Region

    Public Property LineWrap() As Boolean
        Get
            Return MyBase.WordWrap
        End Get
        Set(ByVal value As Boolean)
            MyBase.WordWrap = value
        End Set
    End Property

    <System.ComponentModel.Editor(GetType(WidgetControl.PhysicalPenColorUITypeEditor), _
        GetType(System.Drawing.Design.UITypeEditor)), _
    System.ComponentModel.TypeConverter(GetType(WidgetControl.ColorNameTypeConverter)), _
    System.ComponentModel.Category("Appearance") _
    > _
    Public Shadows Property Pen() As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal Value As Color)
            MyBase.ForeColor = Value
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

    Dim m_TopLine As Integer = 0
    ''' <summary>
    ''' Initialize replaces this default with Bufsize.
    ''' </summary>
    Dim m_TotalLines As Integer = 100


    <System.ComponentModel.TypeConverter(GetType(WidgetControl.StringOrStringArrayConverter))>
    Public Property Text() As WidgetControl.StringOrStringArray
        Get

            Dim result As New WidgetControl.StringOrStringArray("")
            result.a = Me.Lines

            If Me.Lines.Length > 0 Then
                result.s = Me.Lines(0)
            End If

            Return result
        End Get
        Set(ByVal value As WidgetControl.StringOrStringArray)

            ' This holds the new 1-based CurrentLine rather than an index. It is 0 when the
            ' new text is empty and 1 otherwise.
            Dim curLineIdx As Integer = Me.CurrentLine - 1
            'Per BPW return current line to the default value
            UnHiliteLine(curLineIdx)
            ' Find out if a single element or multi-element list
            If value.t Is GetType(String()) Then

                If value.a.Length = 0 Then
                    'Single Case
                    curLineIdx = 0
                    Me.Clear()
                Else
                    curLineIdx = 1
                    Me.Lines = value.a
                End If
            Else
                If String.IsNullOrEmpty(value.s) Then
                    curLineIdx = 0
                    Me.Clear()
                Else
                    curLineIdx = 1
                    MyBase.Text = value.s
                End If
            End If
            'Per BPW set current line based on settings
            ' The old line was unhighlighted above, while it still existed, so the new line is
            ' stored directly and highlighted here. Empty text has no line to highlight.
            m_CurrentLine = curLineIdx
            HiliteLine(curLineIdx - 1)
        End Set
    End Property
    Public Property SETSTRING() As String
        Get
            Return Me.Text.s
        End Get
        Set(ByVal value As String)
            Me.Text = New WidgetControl.StringOrStringArray(value)
        End Set
    End Property
    Public Property SETSTRINGARRAY() As String()
        Get
            Return Me.Text.a
        End Get
        Set(ByVal value As String())
            Me.Text = New WidgetControl.StringOrStringArray(value)
        End Set
    End Property

    <System.ComponentModel.ReadOnly(True)>
    Public Property TopLine() As Integer
        Get
            ' This probes the character at a point half a font height down the client area,
            ' which lies on the first visible line. With LineWrap on, the result counts
            ' displayed lines.
            Dim hgt As Integer = Me.Font.Height
            Dim pt As New Point(2, CInt(hgt / 2))
            ' GetCharIndexFromPosition returns the character nearest the point, even when that
            ' point is beyond the end of the text.
            Dim index As Integer = GetCharIndexFromPosition(pt)
            m_TopLine = GetLineFromCharIndex(index)
            Return m_TopLine + 1
        End Get
        Set(ByVal value As Integer)
            ' The value is 1-based and must name an existing line.
            If value <= 0 Or value > Me.ValidLines Then
                WidgetControl.WidgetManagement.Report_Error(Errors.ERR_INVALID_ARGUMENT)
                Return
            End If

            m_TopLine = value
            'scroll the main text buffer and set cursor.
            Me.SelectionStart = TextBoxAPIHelper.GetLineIndex(Me, m_TopLine - 1)
            Me.ScrollToCaret()

        End Set
    End Property

    Private Property TotalLines() As Integer
        Get
            Return m_TotalLines
        End Get
        Set(ByVal value As Integer)
            m_TotalLines = value
        End Set
    End Property

    <System.ComponentModel.ReadOnly(True)>
    Public Property ValidLines() As Integer
        Get
            ' This is the number of lines currently held, not the TotalLines capacity.
            Return Me.Lines.Length
        End Get
        Set(ByVal Value As Integer)
            'Set no longer valid recreate without new valid lines

            If Value > Me.Lines.Length Then
                'invalid argument
                WidgetControl.WidgetManagement.Report_Error(Errors.ERR_INVALID_ARGUMENT)
                Return
            End If

            If Value = Me.Lines.Length Then
                'NO Change
                Return
            End If

            'Remove Highlighting
            UnHiliteLine(CurrentLine - 1)

            ' Truncating to 0 clears the text and leaves no current line.
            If Value = 0 Then
                'Single Case
                MyBase.Text = String.Empty
                Me.CurrentLine = 0
            Else
                ' Array.Resize keeps the first Value lines and drops the rest from the end.
                Dim tempLines() As String = Me.Lines
                Array.Resize(tempLines, Value)
                Me.Lines = tempLines
                ' A current line that was dropped moves to the new last line, as in DeleteLines.
                If m_CurrentLine > Value Then m_CurrentLine = Value
            End If

            'Redraw Highlighting
            HiliteLine(CurrentLine - 1)

        End Set
    End Property
#End Region

#End Region  'Region_10

#End Region  'NoDocCoding

#Region "LocalEvents"
    ' ----------------------------------------------------------------------------
    '	This section lists all public and private events defined locally.
    '	There are no events defined for this widget.  If you designed a dialog box,
    '	this is where you would enter the definitions for:  
    '	Resize (resizeevent), Move (moveevent), Activate (focusevent), etc.
    ' ----------------------------------------------------------------------------
    Private Sub WPrinter_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        ' The caret is hidden again each time focus arrives, because the control is a
        ' read-only display.
        HideCaret(Me.Handle)
    End Sub
    ' ----------------------------------------------------------------------------
    '	User drawing
    ' ----------------------------------------------------------------------------


    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' When DisplayText is False, the base OnPaint is skipped, so Paint handlers are not
        ' raised.
        If m_paintEnabled Then
            MyBase.OnPaint(e)
        End If
    End Sub
    ' ----------------------------------------------------------------------------
    ' Intercept Key and Mouse events so that help can be handled by the widget.
    ' ----------------------------------------------------------------------------
    Private Sub WPrinter_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If ((e.KeyData = Keys.F1) AndAlso WidgetManagement.ShowContextHelpOnF1()) Then
            WidgetSharedLibrary.ShowContextHelp(Me, WidgetName)
        End If
    End Sub
    Private Sub WPrinter_MouseClick(sender As Object, e As MouseEventArgs) Handles Me.MouseClick
        If ((e.Button = Windows.Forms.MouseButtons.Right) AndAlso WidgetManagement.ShowContextHelpOnRightClick()) Then
            WidgetSharedLibrary.ShowContextHelp(Me, WidgetName)
        End If
    End Sub

    Private Sub WPrinter_Click(sender As Object, e As EventArgs) Handles Me.Click
        If Not MyBase.Text.Length = 0 Then
            ' A click moves the caret, so the caret's logical line becomes the current line
            ' and the highlight moves with it.
            Dim CurPos As Integer = Me.SelectionStart
            Dim charAtPos As Integer = GetFirstCharIndex(CurPos)
            Dim lineAtPos As Integer = GetLineFromCharIdx(charAtPos)
            Dim CurLine As Integer = lineAtPos + 1
            ' This clamp keeps the value within the range the CurrentLine setter accepts.
            If CurLine > Me.ValidLines Then CurLine = Me.ValidLines
            Me.CurrentLine = CurLine
        End If
    End Sub

    Private Sub WPrinter_Layout(sender As Object, e As LayoutEventArgs) Handles Me.Layout
        ' A missing parent form, or one that is not a WidgetForm, is skipped.
        Dim wForm As WidgetForm = TryCast(ImmediateParentForm, WidgetForm)
        If wForm IsNot Nothing Then wForm.RefreshMenuBar()
    End Sub
#End Region  ' LocalEvents

#Region "DONOTDOCCode"

    <System.ComponentModel.Browsable(False)>
    Public Shadows Property Name() As String
        Get
            ' In the designer, the site name wins and is copied into Name.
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

#End Region  'DONOTDOCCode



End Class
