' Wraps the Windows Forms LinkLabel as a widget whose attributes can be read and written by name.
' Its position, size, title, menus and visibility go through WidgetSharedLibrary rather than being
' set directly on the control. The VisibleProperties array does two jobs: it is what PropertyNames
' reports, and the ICustomTypeDescriptor methods use it to filter what a property grid shows.
' Initialize sets the default alignment, title and a 20-by-1 column and row grid. At run time the
' label text doubles as the widget's value in string, real, integer and complex forms, and
' clicking the link starts whatever Url names.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports WidgetControl
Imports WidgetControl.WidgetManagement
Imports WidgetControl.WidgetSharedLibrary

<ToolboxBitmap(GetType(System.Windows.Forms.LinkLabel)), _
DesignerAttribute(GetType(WidgetControl.CustomControlDesigner))> _
Public Class WLinkLabel
    Inherits LinkLabel
    Implements ICustomTypeDescriptor, IWidget, IGenericAttributes, IDialogAttributes

    ''' <summary>
    ''' Identifiers kept for the IWidget interface; nothing in this class reads them beyond the ID
    ''' and SysID properties.
    ''' </summary>
    Private m_ID As Int16 = 0
    Private m_SysID As Int16 = 0
    ''' <summary>
    ''' Font handle carried between FONTS calls: the setter passes it to WidgetCreateFont and the
    ''' getter reads the font spec back from it, so it starts empty until a font is first assigned
    ''' through FONTS or FontSize.
    ''' </summary>
    Private m_hFont As IntPtr = IntPtr.Zero

    ''' <summary>
    ''' Whitelist of attribute names shared by PropertyNames and FilterProperties, so a new public
    ''' property appears in neither place until its name is added here. Because PropertyNames hands
    ''' out this same array, callers must not modify it. FONTS, RVALUE, IVALUE and the other value
    ''' forms are absent and so stay out of the property grid.
    ''' </summary>
    Private VisibleProperties As String() = {"Background", "Border", _
         "Closeable", "FontSize", "Columns", "Height", "HelpFile", "HelpTopic", _
         "InsideHeight", "InsideWidth", "Justification", "Maximizable", _
         "Minimizable", "Movable", "Pen", "Resizable", "Rows", _
         "StackingOrder", "SystemMenu", "SystemMenuCount", _
         "SystemMenuEvent", "Title", "UserData", "Value", _
         "Version", "Width", "WordWrap", "X", "Y", "Visible", "Location", _
         "Size", "Name", "Url"}

    ''' <summary>
    ''' Drives both the BorderStyle chosen in the Border setter and the extra outline drawn in the
    ''' Paint handler. It starts True, but BorderStyle is only changed when Border is assigned.
    ''' </summary>
    Private m_border As Boolean = True
    Private m_helpFile As String = ""
    Private m_helpTopic As String = ""
    Private m_userData As String = ""
    Private Const m_Version As String = "10.0"
    Private m_Visible As Boolean = True
    ''' <summary>
    ''' Holds the last complex value assigned through CVALUE. It is not derived from the text, so
    ''' later changes to Value or Text leave it unchanged.
    ''' </summary>
    Private m_cvalue As Complex_Number
    Private m_url As String = ""

    ''' <summary>
    ''' Turning AutoSize off leaves the size to the Columns, Rows, Width and Height attributes.
    ''' Turning AutoEllipsis on means WordWrap reads False after this runs. Title, Columns and Rows
    ''' are assigned through WidgetSharedLibrary, not stored on the control.
    ''' </summary>
    Public Sub Initialize() Implements IWidget.Initialize
        MyBase.AutoSize = False
        MyBase.AutoEllipsis = True
        TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Title = "LinkLabel"
        Columns = 20
        Rows = 1
    End Sub

    ''' <summary>
    ''' FindForm walks up the parent chain, so this is Nothing while the control is not on a form;
    ''' the Focus, InsideHeight and InsideWidth members use it without a check and assume the
    ''' control is already placed.
    ''' </summary>
    Private ReadOnly Property ImmediateParentForm() As Form
        Get
            Return FindForm()
        End Get
    End Property

#Region "IWidget Implementation"
    Public Property ID() As Short Implements IWidget.ID
        Get
            Return m_ID
        End Get
        Set(ByVal value As Short)
            m_ID = value
        End Set
    End Property

    Public Property SysID() As Short Implements IWidget.SysID
        Get
            Return m_SysID
        End Get
        Set(ByVal value As Short)
            m_SysID = value
        End Set
    End Property

    ''' <summary>
    ''' Name-based access used by generic widget code; both directions pass this control and the
    ''' name to WidgetSharedLibrary, which decides what each name maps to.
    ''' </summary>
    Public Property Attribute(ByVal name As String) As Object Implements IWidget.Attribute
        Get
            Return WidgetSharedLibrary.Attribute(Me, name)
        End Get
        Set(ByVal value As Object)
            WidgetSharedLibrary.Attribute(Me, name) = value
        End Set
    End Property

    Public ReadOnly Property AttributeType(ByVal name As String) As System.Type Implements IWidget.AttributeType
        Get
            Return WidgetSharedLibrary.AttributeType(Me, name)
        End Get
    End Property

    Public ReadOnly Property HasAttribute(ByVal name As String) As Boolean Implements IWidget.HasAttribute
        Get
            Return WidgetSharedLibrary.HasAttribute(Me, name)
        End Get
    End Property

    ''' <summary>
    ''' Returns the same whitelist that FilterProperties applies, so the names a script sees and the
    ''' names a designer shows stay the same.
    ''' </summary>
    Public ReadOnly Property PropertyNames() As String() Implements IWidget.PropertyNames
        Get
            Return VisibleProperties
        End Get
    End Property

    Public Shared ReadOnly Property CreatesWindow() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Function AddToParent(ByVal parent As Object) As Errors Implements IWidget.AddToParent
        ' Attaching is left to the caller, which adds the control to the parent itself.
        Return Errors.ERR_BPLUS_NOTIMPLEMENTED
    End Function

    ''' <summary>
    ''' Passed to ShowContextHelp from both the right-click and the F1 paths, so it acts as the help
    ''' key for every WLinkLabel.
    ''' </summary>
    Public Shared ReadOnly Property WidgetName() As String
        Get
            Return "LinkLabel"
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Text font spec in and out: the setter builds a Font from the spec and assigns it, which goes
    ''' through the Font override to the base control. The getter reports from the stored handle,
    ''' not from the current Font, so a Font set directly is not reflected here.
    ''' </summary>
    Public Property FONTS() As String
        Get
            Return WidgetManagement.WidgetGetFontSpec(m_hFont)
        End Get
        Set(ByVal Value As String)
            Font = WidgetManagement.WidgetCreateFont(Value, m_hFont)
        End Set
    End Property

    ''' <summary>
    ''' Designer-visible alias for FONTS, since FONTS itself is not in the whitelist.
    ''' </summary>
    Public Property FontSize() As String
        Get
            Return FONTS
        End Get
        Set(ByVal Value As String)
            FONTS = Value
        End Set
    End Property

    Public Overloads Overrides Property Font() As System.Drawing.Font
        Get
            Return MyBase.Font
        End Get
        Set(ByVal Value As System.Drawing.Font)
            MyBase.Font = Value
        End Set
    End Property

#Region "ICustomTypeDescriptor Implementation"

    ''' <summary>
    ''' Keeps a descriptor only if its name is in VisibleProperties and it is browsable, so
    ''' properties marked Browsable(False) stay hidden even when listed. Output order follows the
    ''' incoming collection, not the whitelist. The Contains check skips a descriptor already added,
    ''' so a duplicate in the input appears once.
    ''' </summary>
    Private Function FilterProperties(ByVal pdc As PropertyDescriptorCollection) As PropertyDescriptorCollection
        Dim visibleNames As New List(Of String)
        For Each propname As String In VisibleProperties
            visibleNames.Add(propname)
        Next

        Dim pdcnew As New PropertyDescriptorCollection(New PropertyDescriptor() {})

        ' Iterate through the PropertyDescriptorCollection passed in and 
        ' add the PropertyDescriptor elements to the new collection
        ' if the property appears in visibleNames.
        For Each propdesc As PropertyDescriptor In pdc
            If visibleNames.Contains(propdesc.Name) AndAlso propdesc.IsBrowsable Then
                If Not pdcnew.Contains(propdesc) Then
                    pdcnew.Add(propdesc)
                End If
            End If
        Next

        Return pdcnew
    End Function

    ''' <summary>
    ''' Each pass-through below uses the noCustomTypeDesc overload with True so TypeDescriptor reads
    ''' the type's own metadata instead of calling back into this ICustomTypeDescriptor, which would
    ''' otherwise recurse without end.
    ''' </summary>
    Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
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

    ''' <summary>
    ''' Both GetProperties overloads go through FilterProperties, so any property grid or designer
    ''' that asks for properties sees only the whitelisted, browsable ones.
    ''' </summary>
    Function GetProperties(ByVal attributes() As System.Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        Return FilterProperties(TypeDescriptor.GetProperties(Me, attributes, True))
    End Function

    Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        Return FilterProperties(TypeDescriptor.GetProperties(Me, True))
    End Function

    ''' <summary>
    ''' Every filtered descriptor describes a member of this control itself, so the control is the
    ''' owner for all of them.
    ''' </summary>
    Function GetPropertyOwner(ByVal pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
        Return Me
    End Function
#End Region

    Public Property Background() As Color Implements IGenericAttributes.Background
        Get
            Return BackColor
        End Get
        Set(ByVal Value As Color)
            BackColor = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets the native border style as well as the flag; with True, the Paint handler also draws
    ''' its own outline inside the client area.
    ''' </summary>
    Public Property Border() As Boolean Implements IGenericAttributes.Border
        Get
            Return m_border
        End Get
        Set(ByVal Value As Boolean)
            m_border = Value
            If m_border Then
                BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
            Else
                BorderStyle = System.Windows.Forms.BorderStyle.None
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter reports the control's own focus state. The setter first sets ApplicationFocus on
    ''' a ContainedForm parent to the inverse of the value, then False shows the parent form and
    ''' focuses this control, while True hides the parent form and calls BPW_FocusHTBasicWindow. The
    ''' MouseClick handler relies on the False branch.
    ''' </summary>
    Public Property Focus() As Boolean Implements IGenericAttributes.Focus
        Get
            Return Focused
        End Get
        Set(ByVal Value As Boolean)
            Dim cf As ContainedForm = TryCast(ImmediateParentForm, ContainedForm)

            If Not cf Is Nothing Then
                cf.ApplicationFocus = Not Value
            End If

            If Not Value Then
                ImmediateParentForm.Show()
                MyBase.Focus()
            Else
                ImmediateParentForm.Hide()
                BPW_FocusHTBasicWindow()
            End If
        End Set
    End Property

    Public Property Height() As Int32 Implements IDialogAttributes.Height
        Get
            Return WidgetSharedLibrary.DialogHeight(Me)
        End Get
        Set(ByVal Value As Int32)
            WidgetSharedLibrary.DialogHeight(Me) = Value
        End Set
    End Property

    Public Property HelpFile() As String Implements IGenericAttributes.HelpFile
        Get
            Return m_helpFile
        End Get
        Set(ByVal Value As String)
            m_helpFile = Value
        End Set
    End Property

    Public Property HelpTopic() As String Implements IGenericAttributes.HelpTopic
        Get
            Return m_helpTopic
        End Get
        Set(ByVal Value As String)
            m_helpTopic = Value
        End Set
    End Property

    ''' <summary>
    ''' A level-0 widget reports its parent form's client height rather than the label's own; for
    ''' example a 100-pixel-high label on a form with a 300-pixel client area returns 300 in that
    ''' case.
    ''' </summary>
    Public ReadOnly Property InsideHeight() As Int32 Implements IGenericAttributes.InsideHeight
        Get
            Dim clientHeight As Int32 = ClientSize.Height

            If WidgetSharedLibrary.IsLevel0Widget(Me) Then clientHeight = ImmediateParentForm.ClientSize.Height

            Return clientHeight
        End Get
    End Property

    ''' <summary>
    ''' Same rule as InsideHeight, applied to width.
    ''' </summary>
    Public ReadOnly Property InsideWidth() As Int32 Implements IGenericAttributes.InsideWidth
        Get
            Dim clientWidth As Int32 = ClientSize.Width

            If WidgetSharedLibrary.IsLevel0Widget(Me) Then clientWidth = ImmediateParentForm.ClientSize.Width

            Return clientWidth
        End Get
    End Property

    Public Property RestoreScreen() As Boolean Implements IGenericAttributes.RestoreScreen
        Get
            Return False
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Position of this control in its parent's Controls collection; in Windows Forms index 0 is
    ''' the front of the z-order. Without a parent the getter gives -1 and the setter does nothing.
    ''' </summary>
    Public Property StackingOrder() As Int32 Implements IGenericAttributes.StackingOrder
        Get
            If Parent IsNot Nothing Then
                Return Parent.Controls.IndexOf(Me)
            Else
                Return -1
            End If
        End Get
        Set(ByVal Value As Int32)
            If Parent IsNot Nothing Then Parent.Controls.SetChildIndex(Me, Value)
        End Set
    End Property

    Public Property UserData() As String Implements IGenericAttributes.UserData
        Get
            Return m_userData
        End Get
        Set(ByVal Value As String)
            m_userData = Value
        End Set
    End Property

    Public ReadOnly Property Version() As String Implements IGenericAttributes.Version
        Get
            Return m_Version
        End Get
    End Property

    ''' <summary>
    ''' In design mode the getter returns the stored flag so a widget marked hidden still appears on
    ''' the design surface. At run time it returns the base Visible, which is also False while any
    ''' parent is hidden.
    ''' </summary>
    Public Property Visible() As Boolean Implements IGenericAttributes.Visible
        Get
            If DesignMode Then
                Return m_Visible
            End If

            Return MyBase.Visible
        End Get
        Set(ByVal Value As Boolean)
            ' The flag is stored in both modes. Only at run time is it passed to
            ' WidgetSharedLibrary.Visible.
            m_Visible = Value

            If Not DesignMode Then
                WidgetSharedLibrary.Visible(Me) = Value
            End If
        End Set
    End Property

    Public Property Width() As Int32 Implements IDialogAttributes.Width
        Get
            Return WidgetSharedLibrary.DialogWidth(Me)
        End Get
        Set(ByVal Value As Int32)
            WidgetSharedLibrary.DialogWidth(Me) = Value
        End Set
    End Property

    ''' <summary>
    ''' Shadows Control.Size so that both directions go through the Width and Height attributes and
    ''' WidgetSharedLibrary; width is assigned before height.
    ''' </summary>
    Public Shadows Property Size() As Drawing.Size
        Get
            Return New System.Drawing.Size(Width, Height)
        End Get
        Set(ByVal Value As Drawing.Size)
            Width = Value.Width
            Height = Value.Height
        End Set
    End Property

    Public Property X() As Int32 Implements IDialogAttributes.X
        Get
            Return WidgetSharedLibrary.DialogX(Me)
        End Get
        Set(ByVal Value As Int32)
            WidgetSharedLibrary.DialogX(Me) = Value
        End Set
    End Property

    Public Property Y() As Int32 Implements IDialogAttributes.Y
        Get
            Return WidgetSharedLibrary.DialogY(Me)
        End Get
        Set(ByVal Value As Int32)
            WidgetSharedLibrary.DialogY(Me) = Value
        End Set
    End Property

    Public Property Maximizable() As Boolean Implements IDialogAttributes.Maximizable
        Get
            Return WidgetSharedLibrary.Maximizable(Me)
        End Get
        Set(ByVal Value As Boolean)
            WidgetSharedLibrary.Maximizable(Me) = Value
        End Set
    End Property

    Public Property Minimizable() As Boolean Implements IDialogAttributes.Minimizable
        Get
            Return WidgetSharedLibrary.Minimizable(Me)
        End Get
        Set(ByVal Value As Boolean)
            WidgetSharedLibrary.Minimizable(Me) = Value
        End Set
    End Property

    Public Property Movable() As Boolean Implements IDialogAttributes.Movable
        Get
            Return WidgetSharedLibrary.Movable(Me)
        End Get
        Set(ByVal Value As Boolean)
            WidgetSharedLibrary.Movable(Me) = Value
        End Set
    End Property

    Public Property Resizable() As Boolean Implements IDialogAttributes.Resizable
        Get
            Return WidgetSharedLibrary.Resizable(Me)
        End Get
        Set(ByVal Value As Boolean)
            WidgetSharedLibrary.Resizable(Me) = Value
        End Set
    End Property

    Public Property SystemMenu() As String() Implements IDialogAttributes.SystemMenu
        Get
            Return WidgetSharedLibrary.SystemMenu(Me)
        End Get
        Set(ByVal Value As String())
            WidgetSharedLibrary.SystemMenu(Me) = Value
        End Set
    End Property

    ''' <summary>
    ''' Single-entry view of the system menu. The getter gives the first entry, or an empty string
    ''' for an empty menu. The setter replaces the whole menu, so setting "C" on a menu of {"A","B"}
    ''' leaves {"C"}.
    ''' </summary>
    Public Property S_SYS_MENU() As String Implements IDialogAttributes.S_SYS_MENU
        Get
            If SystemMenu.Length = 0 Then
                Return String.Empty
            Else
                Return SystemMenu(0)
            End If
        End Get
        Set(ByVal value As String)
            Dim list As New List(Of String)
            list.Add(value)
            SystemMenu = list.ToArray
        End Set
    End Property

    ''' <summary>
    ''' Whole-array alias of SystemMenu, with no copying or checks of its own.
    ''' </summary>
    Public Property A_SYS_MENU() As String() Implements IDialogAttributes.A_SYS_MENU
        Get
            Return SystemMenu
        End Get
        Set(ByVal value As String())
            SystemMenu = value
        End Set
    End Property

    Public ReadOnly Property SystemMenuCount() As Int32 Implements IDialogAttributes.SystemMenuCount
        Get
            Return WidgetSharedLibrary.SystemMenuCount(Me)
        End Get
    End Property

    Public ReadOnly Property SystemMenuEvent() As Int32 Implements IDialogAttributes.SystemMenuEvent
        Get
            Return WidgetSharedLibrary.SystemMenuEvent(Me)
        End Get
    End Property

    Public Property Title() As String Implements IDialogAttributes.Title
        Get
            Return WidgetSharedLibrary.DialogTitle(Me)
        End Get
        Set(ByVal Value As String)
            WidgetSharedLibrary.DialogTitle(Me) = Value
        End Set
    End Property

    Public Shadows Property Closeable() As Boolean
        Get
            Return WidgetSharedLibrary.Closable(Me)
        End Get
        Set(ByVal Value As Boolean)
            WidgetSharedLibrary.Closable(Me) = Value
        End Set
    End Property

    Public Overloads Property Columns() As Int32
        Get
            Return WidgetSharedLibrary.DialogColumns(Me)
        End Get
        Set(ByVal Value As Int32)
            WidgetSharedLibrary.DialogColumns(Me) = Value
        End Set
    End Property

    ''' <summary>
    ''' Encodes TextAlign as "ROW,COLUMN" in the same words the setter accepts, so reading and
    ''' writing back gives the same alignment; the starting value covers any alignment outside the
    ''' nine cases.
    ''' </summary>
    Public Overloads Property Justification() As String
        Get
            Dim justify As String = "MIDDLE,CENTER"
            Select Case TextAlign
                Case System.Drawing.ContentAlignment.BottomCenter : justify = "BOTTOM,CENTER"
                Case System.Drawing.ContentAlignment.BottomLeft : justify = "BOTTOM,LEFT"
                Case System.Drawing.ContentAlignment.BottomRight : justify = "BOTTOM,RIGHT"
                Case System.Drawing.ContentAlignment.MiddleCenter : justify = "MIDDLE,CENTER"
                Case System.Drawing.ContentAlignment.MiddleLeft : justify = "MIDDLE,LEFT"
                Case System.Drawing.ContentAlignment.MiddleRight : justify = "MIDDLE,RIGHT"
                Case System.Drawing.ContentAlignment.TopCenter : justify = "TOP,CENTER"
                Case System.Drawing.ContentAlignment.TopLeft : justify = "TOP,LEFT"
                Case System.Drawing.ContentAlignment.TopRight : justify = "TOP,RIGHT"
            End Select

            Return justify
        End Get
        Set(ByVal Value As String)
            Dim horizontalAlign As String = "CENTER"
            Dim verticalAlign As String = "MIDDLE"

            ' Tokens are matched exactly, with no trimming or case folding, so "TOP, LEFT" or
            ' "top,left" leaves the missing part at its default. A token that matches nothing
            ' is ignored, and a later token of the same group overrides an earlier one.
            ' verticalAlign collects the row word and horizontalAlign the column word. For example,
            ' "LEFT,TOP" gives TopLeft, "RIGHT" gives MiddleRight, and an empty string gives
            ' MiddleCenter. A Nothing value throws on Split.
            Dim values() As String = Value.Split(New Char() {","c})
            For Each val As String In values
                Select Case val
                    Case "BOTTOM", "MIDDLE", "TOP"
                        verticalAlign = val
                    Case "LEFT", "CENTER", "RIGHT"
                        horizontalAlign = val
                End Select
            Next

            ' The two groups of three words give all nine combinations listed below, so TextAlign
            ' is always assigned once the tokens have been read.
            Select Case verticalAlign + "," + horizontalAlign
                Case "BOTTOM,CENTER" : TextAlign = System.Drawing.ContentAlignment.BottomCenter
                Case "BOTTOM,LEFT" : TextAlign = System.Drawing.ContentAlignment.BottomLeft
                Case "BOTTOM,RIGHT" : TextAlign = System.Drawing.ContentAlignment.BottomRight
                Case "MIDDLE,CENTER" : TextAlign = System.Drawing.ContentAlignment.MiddleCenter
                Case "MIDDLE,LEFT" : TextAlign = System.Drawing.ContentAlignment.MiddleLeft
                Case "MIDDLE,RIGHT" : TextAlign = System.Drawing.ContentAlignment.MiddleRight
                Case "TOP,CENTER" : TextAlign = System.Drawing.ContentAlignment.TopCenter
                Case "TOP,LEFT" : TextAlign = System.Drawing.ContentAlignment.TopLeft
                Case "TOP,RIGHT" : TextAlign = System.Drawing.ContentAlignment.TopRight
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Maps to ForeColor; the editor and converter attributes let the property grid pick and show
    ''' the color by name.
    ''' </summary>
    <Editor(GetType(WidgetControl.PhysicalPenColorUITypeEditor), GetType(System.Drawing.Design.UITypeEditor)), _
    Category("Appearance"), _
    TypeConverter(GetType(WidgetControl.ColorNameTypeConverter))> _
    Public Shadows Property Pen() As Color
        Get
            Return ForeColor
        End Get
        Set(ByVal Value As Color)
            ForeColor = Value
        End Set
    End Property

    Public Overloads Property Rows() As Int32
        Get
            Return WidgetSharedLibrary.DialogRows(Me)
        End Get
        Set(ByVal Value As Int32)
            WidgetSharedLibrary.DialogRows(Me) = Value
        End Set
    End Property

    ''' <summary>
    ''' Shadows the base Value so that the label text itself is the widget's value; the RVALUE,
    ''' IVALUE and SVALUE forms all read and write through here.
    ''' </summary>
    Public Shadows Property Value() As String
        Get
            Return Text
        End Get
        Set(ByVal Value As String)
            Text = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter parses the text with Double.TryParse in the current culture; a failed parse
    ''' leaves 0, so "3.5" gives 3.5 and "abc" or an empty text gives 0. The setter shows whatever
    ''' string FormatDouble leaves in temp.
    ''' </summary>
    Public Property RVALUE() As Double
        Get
            Dim result As Double = 0
            Double.TryParse(Value, result)
            Return result
        End Get
        Set(ByVal Value As Double)
            Dim temp As String = ""
            FormatDouble(Value, temp)
            Me.Value = temp
        End Set
    End Property

    ''' <summary>
    ''' Parses as a double, then CInt rounds half to even, so "2.5" gives 2, "3.5" gives 4 and
    ''' unparseable text gives 0. A value beyond the Integer range, such as "1e10", makes CInt throw
    ''' an OverflowException.
    ''' </summary>
    Public Property IVALUE() As Integer
        Get
            Dim doubleresult As Double = 0
            Double.TryParse(Value, doubleresult)
            Return CInt(doubleresult)
        End Get
        Set(ByVal Value As Integer)
            Me.Value = Value.ToString
        End Set
    End Property

    Public Property SVALUE() As String
        Get
            Return Me.Value
        End Get
        Set(ByVal Value As String)
            Me.Value = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter stores the number and then writes its formatted text as the value. The getter
    ''' returns only the stored number, so it does not follow later edits to the text.
    ''' </summary>
    Public Property CVALUE() As Complex_Number
        Get
            Return m_cvalue
        End Get
        Set(ByVal Value As Complex_Number)
            m_cvalue = Value
            Dim temp As String = ""
            FormatComplex(Value, temp)
            Me.Value = temp
        End Set
    End Property

    ''' <summary>
    ''' Stored only as the inverse of AutoEllipsis, so Initialize leaves it False and setting it
    ''' True also turns the ellipsis off.
    ''' </summary>
    Public Property WordWrap() As Boolean
        Get
            Return Not AutoEllipsis
        End Get
        Set(ByVal Value As Boolean)
            AutoEllipsis = Not Value
        End Set
    End Property

    Public Property Url() As String
        Get
            Return m_url
        End Get
        Set(ByVal value As String)
            m_url = value
        End Set
    End Property

    ''' <summary>
    ''' Help is shown first when enabled, then any click, whatever the button, sets Focus to False,
    ''' which shows the parent form and gives this control focus.
    ''' </summary>
    Private Sub WLinkLabel_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseClick
        If e.Button = Windows.Forms.MouseButtons.Right AndAlso _
            WidgetManagement.ShowContextHelpOnRightClick Then
            ShowContextHelp(Me, WidgetName)
        End If

        Focus = False
    End Sub

    ''' <summary>
    ''' Only a non-empty Url is acted on. LinkVisited is set before Process.Start, so the link shows
    ''' as visited even if starting the target throws.
    ''' </summary>
    Private Sub WLinkLabel_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles Me.LinkClicked
        If m_url.Length > 0 Then
            Try
                LinkVisited = True
                Process.Start(m_url)
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Marking F1 as an input key makes it reach OnKeyDown as an ordinary key press instead of
    ''' being taken during key preprocessing.
    ''' </summary>
    Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
        If keyData = Keys.F1 Then Return True
        Return MyBase.IsInputKey(keyData)
    End Function

    ''' <summary>
    ''' Help is shown before the base call, so KeyDown handlers still run after it and cannot stop
    ''' it by setting Handled.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        If e.KeyData = Keys.F1 AndAlso _
        WidgetManagement.ShowContextHelpOnF1 Then
            ShowContextHelp(Me, WidgetName)
        End If

        MyBase.OnKeyDown(e)
    End Sub

    Private Sub WLinkLabel_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles Me.Paint
        ' Draw border
        If m_border Then
            ' Width and height are reduced by one so the right and bottom lines land on the last
            ' visible pixel; a 100-by-20 display area is outlined with a 99-by-19 rectangle.
            ' Color.Empty is passed as the color argument.
            CustomDrawing.RenderBorder(e.Graphics, New System.Drawing.Rectangle(DisplayRectangle.X, DisplayRectangle.Y, DisplayRectangle.Width - 1, DisplayRectangle.Height - 1), System.Drawing.Color.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Hidden from the property grid. The getter first copies a non-empty site name into the base
    ''' Name, so a rename made through the designer site is reported. The setter updates both the
    ''' control and its site.
    ''' </summary>
    <Browsable(False)> _
    Public Shadows Property Name() As String
        Get
            If Site IsNot Nothing AndAlso Not String.IsNullOrEmpty(Site.Name) Then
                MyBase.Name = Site.Name
            End If

            Return MyBase.Name
        End Get
        Set(ByVal value As String)
            MyBase.Name = value
            If Site IsNot Nothing Then
                Site.Name = value
            End If
        End Set
    End Property
End Class
