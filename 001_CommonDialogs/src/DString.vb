' Hosts a prompt label, an image box and an editable text box inside a dialog form, and exposes
' the text box's editing operations and the host form's window settings as properties of one
' control. FinalizeLayout runs once all widgets exist and picks AutoSizeAdjust or FixedSizeAdjust
' from the host's AutoSize flag. Both first put the label and text box back at positions captured
' in the constructor, grow the host through AutoSizeInflate, and stack the text box under the
' label, then call CenterPrompt or LeftJustPrompt and finally CenterWidget. The
' ICustomTypeDescriptor members defer to TypeDescriptor, except that property lists are cut down
' to the names in VisibleProperties. The host form is looked up again on every access, and many
' members return a default when no host is found.
Imports System.ComponentModel
Imports WidgetControl

Public Class DString
  Implements ICustomTypeDescriptor, IDialog, IDialogAttributes

#Region "Member Variables"
  ''' <summary>
  ''' Designer positions of the label and text box. Each layout pass moves the controls back to
  ''' these points first, so calling FinalizeLayout again starts from the same geometry and does not
  ''' add to earlier shifts.
  ''' </summary>
  Private m_LabelAnchor As Point
  Private m_TextBoxAnchor As Point
  ''' <summary>
  ''' Font handle that WidgetCreateFont receives when a font is built and that WidgetGetFontSpec
  ''' reads when the spec is requested.
  ''' </summary>
  Private m_hFont As IntPtr = IntPtr.Zero

  ''' <summary>
  ''' Whitelist for FilterProperties, matched case-sensitively against PropertyDescriptor.Name.
  ''' FontSize is listed and FONTS is not, so only the alias shows up. Writefile matches the casing
  ''' of the property declared below.
  ''' </summary>
  Private VisibleProperties() As String = {"AutoScroll", "Background", "Border", _
       "Closeable", "Columns", "ConvertCase", "CopySelection", "CursorPosition", _
       "CutSelection", "DeleteSelection", "Focus", "FontSize", "Height", "HelpFile", _
       "HelpTopic", "HorizontalScroll", "InsideHeight", "InsideWidth", "Line", _
       "LineLength", "LineNumber", "Lines", "Maximizable", "MaximumLength", "Minimizable", _
       "Modified", "Movable", "Multiline", "PasswordCharacter", "Paste", "Pen", _
       "ReadFile", "Resizable", "Rows", "Scrollbars", "Search", "Selection", _
       "SelectionLength", "StackingOrder", "SystemMenu", "SystemMenuCount", _
       "SystemMenuEvent", "TabStop", "TextLength", "Title", "UserData", "Value", _
       "Version", "VerticalScroll", "Visible", "Width", "Writefile", "X", "Y", _
       "Location", "Size"}
#End Region


#Region "Construction"
  Public Sub New()
    ' This call is required by the common file format designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    m_LabelAnchor = m_Label.Location
    ' Anchors are read only after InitializeComponent, because the label and text box are created
    ' and placed there.
    m_TextBoxAnchor = m_TextBox.Location

  End Sub

#End Region

#Region "Events"
  Private Sub DString_Load(ByVal sender As Object, ByVal e As System.EventArgs) _
       Handles MyBase.Load
    ' Focus is not set during Load. The timer's first tick selects the text box once Load has
    ' returned.
    SetFocusTimer.Start()
  End Sub

  Private Sub SetFocusTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) _
       Handles SetFocusTimer.Tick
    m_TextBox.Select()
    ' Stopping on the first tick makes the focus change happen only once.
    SetFocusTimer.Stop()
  End Sub
#End Region

#Region "Private Methods"

  ''' <summary>
  ''' Centres the label inside this control, then shifts it by half the gap between the host's
  ''' client width and this control's width. Example: control 300, label 100, client 340 gives
  ''' leftOfCenter 150-50=100 and offset 20, so the left edge is 120. CInt rounds halves to even, so
  ''' 150.5 becomes 150.
  ''' </summary>
  Private Sub CenterPrompt()
    Dim formClientRect As Rectangle = ImmediateParentForm.ClientRectangle
    Dim imgRect As Rectangle = m_ImageBox.Bounds
    Dim labelRect As Rectangle = m_Label.Bounds
    Dim widgetRect As Rectangle = Me.Bounds

    Dim halfWidgetWidth As Integer = CInt(widgetRect.Size.Width / 2)
    Dim halfLabelWidth As Integer = CInt(labelRect.Size.Width / 2)
    Dim leftOfCenter As Integer = halfWidgetWidth - halfLabelWidth
    Dim formCenterOffset As Integer = CInt((formClientRect.Width - widgetRect.Width) / 2)
    Dim finalLeft As Integer = leftOfCenter + formCenterOffset
    ' Only the horizontal position changes; the label keeps the top set by the vertical pass.
    Dim finalTop As Integer = labelRect.Y

    ' The label moves only if the centred left edge lies right of its current X, or if its top is
    ' below the image bottom. A label wider than the control therefore stays where it is unless it
    ' sits below the image.
    If (finalLeft > labelRect.X) Or (finalTop > imgRect.Bottom) Then
      m_Label.Location = New Point(finalLeft, labelRect.Y)
    End If
  End Sub

  ''' <summary>
  ''' Uses the same centring arithmetic as CenterPrompt, applied to the text box. The top is the
  ''' label's bottom, so this must run after the label's final vertical position is set.
  ''' </summary>
  Private Sub CenterWidget()
    Dim formClientRect As Rectangle = ImmediateParentForm.ClientRectangle
    Dim widgetRect As Rectangle = Me.Bounds
    Dim labelRect As Rectangle = m_Label.Bounds
    Dim textWidgRect As Rectangle = m_TextBox.Bounds

    Dim halfWidgetWidth As Integer = CInt(widgetRect.Size.Width / 2)
    Dim halfTextBoxWidth As Integer = CInt(textWidgRect.Size.Width / 2)
    Dim leftOfCenter As Integer = halfWidgetWidth - halfTextBoxWidth
    Dim formCenterOffset As Integer = CInt((formClientRect.Width - widgetRect.Width) / 2)
    Dim finalLeft As Integer = leftOfCenter + formCenterOffset
    Dim finalTop As Integer = labelRect.Bottom

    m_TextBox.Location = New Point(finalLeft, finalTop)
  End Sub

  Private Sub LeftJustPrompt()
    ' Puts X back to the designer anchor while keeping the Y chosen by the vertical pass.
    Dim updatePoint As New Point(m_LabelAnchor.X, m_Label.Location.Y)
    m_Label.Location = updatePoint
  End Sub

  Private Sub AutoSizeAdjust()

    ' Temporarily restore the label and widget to their original anchor
    ' points to correctly calculate the AutoSize
    m_Label.Location = m_LabelAnchor
    m_TextBox.Location = m_TextBoxAnchor

    Dim formBounds As Rectangle = ImmediateParentForm.Bounds
    Dim widgetBounds As Rectangle = Me.Bounds
    Dim imageBounds As Rectangle = m_ImageBox.Bounds
    Dim labelBounds As Rectangle = m_Label.Bounds
    Dim textBoxBounds As Rectangle = m_TextBox.Bounds

    ' Auto Size Algorithm ----------------------
    ' 1) Set the Label left against the Form margin
    ' 2) Set the Widget right against the Form margin
    ' 3) Set the Widget below the Label
    ' 4) Determine the width (the larger of the two widgets
    ' 5) Determine the Height (Widget + Widget below + padding)
    ' 6) Set the top border against the form top border
    '---------------------------------------------
    Dim totalHeight As Integer
    ' Horizontal margin added once on each side of the wider of the label and text box.
    Dim widgetMarginHorz As Integer = 36
    Dim topOfWidget As Integer

    ' Calculate Width and Height
    Dim heightAdj As Integer
    totalHeight = 0 ' reset height
    Dim widthValue As Integer = 0
    ' Height is label top + label height + text box height + 10. Example: 10 + 20 + 25 + 10 = 65.
    totalHeight += labelBounds.Y
    totalHeight += labelBounds.Height
    totalHeight += textBoxBounds.Height
    totalHeight += 10
    ' If the text box top is less than 4 px below the image bottom, twice that shortfall is added.
    ' Example: image bottom 40, text box top 30 gives heightAdj 14, and 65 becomes 93.
    If (textBoxBounds.Top < (imageBounds.Bottom + 4)) Then
      heightAdj = imageBounds.Bottom - textBoxBounds.Top + 4
      totalHeight += (heightAdj * 2)
    End If

    ' Width is the wider control plus 72. Example: label 200 and text box 150 give 272.
    widthValue += Math.Max(labelBounds.Width, textBoxBounds.Width)
    widthValue += (2 * widgetMarginHorz)
    ' The height delta is taken against this control's height and the width delta against the
    ' host's full width. AutoSizeInflate then grows or shrinks the host by those amounts.
    Dim adjHeight As Integer = totalHeight - widgetBounds.Height
    Dim adjWidth As Integer = widthValue - formBounds.Width
    Me.ImmediateParentForm.AutoSizeInflate(adjWidth, adjHeight)

    ' Bounds are read again because AutoSizeInflate has just changed the host and this control.
    formBounds = ImmediateParentForm.Bounds
    widgetBounds = Me.Bounds
    Dim labelTotalHeight As Integer = labelBounds.Height + textBoxBounds.Height
    Dim heightOfWidget As Integer = widgetBounds.Height
    ' Centres the label-plus-text-box stack vertically. Example: control height 120 and stack 45
    ' give 60-22.5=37.5, which CInt rounds to 38.
    topOfWidget = CInt(heightOfWidget / 2 - labelTotalHeight / 2)
    m_Label.Location = New Point(labelBounds.X, topOfWidget)
    labelBounds = m_Label.Bounds
    ' Uses labelBounds refreshed on the line above, so the text box sits directly under the
    ' label's new position.
    m_TextBox.Location = New Point(textBoxBounds.X, labelBounds.Bottom)
    textBoxBounds = m_TextBox.Bounds

    If Justification = DialogJustification.Centered Then
      CenterPrompt()
    Else
      LeftJustPrompt()
    End If

    CenterWidget()
  End Sub

  ''' <summary>
  ''' Keeps the host's current size, widening it only when the label or text box reaches past this
  ''' control's right edge. The text box then fills the remaining height and most of the width.
  ''' </summary>
  Private Sub FixedSizeAdjust()
    ' Temporarily restore the label and widget to their original anchor
    ' points to correctly fix the size
    m_Label.Location = m_LabelAnchor
    m_TextBox.Location = m_TextBoxAnchor

    Dim formBounds As Rectangle = ImmediateParentForm.Bounds
    Dim widgetBounds As Rectangle = Me.Bounds
    Dim labelBounds As Rectangle = m_Label.Bounds
    Dim textBoxBounds As Rectangle = m_TextBox.Bounds
    Dim imageBounds As Rectangle = m_ImageBox.Bounds
    Dim adjWidth As Integer

    ' Expand width of Form
    ' -------------------------
    If labelBounds.Right > widgetBounds.Right Then
      adjWidth = labelBounds.Right - widgetBounds.Right
      Me.ImmediateParentForm.AutoSizeInflate(adjWidth, 0)
      formBounds = ImmediateParentForm.Bounds
      widgetBounds = Me.Bounds
    End If

    ' Expand height of edit ctl
    ' ------------------------------------
    Dim heightOfCtl As Integer = widgetBounds.Height
    heightOfCtl -= labelBounds.Y
    heightOfCtl -= labelBounds.Height
    Dim heightAdj As Integer
    ' When the label bottom is less than 5 px below the image bottom, twice that shortfall is
    ' taken off. Example: image bottom 40 (limit 45) and label bottom 30 give heightAdj 30, and
    ' 170 becomes 140.
    If labelBounds.Bottom < (imageBounds.Bottom + 5) Then
      heightAdj = ((imageBounds.Bottom + 5) - labelBounds.Bottom) * 2
      heightOfCtl = heightOfCtl - heightAdj
    End If

    ' This check uses the text box's anchored size, because it is measured before the resize
    ' below.
    If textBoxBounds.Right > widgetBounds.Right Then
      adjWidth = textBoxBounds.Right - widgetBounds.Right
      Me.ImmediateParentForm.AutoSizeInflate(adjWidth, 0)
      formBounds = ImmediateParentForm.Bounds
      widgetBounds = Me.Bounds
    End If

    Dim widthOfCtl As Integer = widgetBounds.Width
    ' The text box width is this control's width less a fixed 20.
    widthOfCtl -= 20
    m_TextBox.Size = New Size(widthOfCtl, heightOfCtl)
    textBoxBounds = m_TextBox.Bounds

    Dim compositeHeight As Integer = labelBounds.Height + textBoxBounds.Height
    Dim heightOfWidget As Integer = widgetBounds.Height
    ' Centres the stack vertically, as in AutoSizeAdjust.
    Dim topOfWidget As Integer = CInt(heightOfWidget / 2 - compositeHeight / 2)
    ' Pushes the stack down so the label bottom is at least 5 px below the image bottom. Example:
    ' top 20 and label height 20 give 40 < 45, so top becomes 25.
    If topOfWidget + labelBounds.Height < imageBounds.Bottom + 5 Then
      topOfWidget = topOfWidget + (imageBounds.Bottom + 5 - (topOfWidget + labelBounds.Height))
    End If
    m_Label.Location = New Point(labelBounds.X, topOfWidget)
    labelBounds = m_Label.Bounds
    m_TextBox.Location = New Point(textBoxBounds.X, labelBounds.Bottom)
    textBoxBounds = m_TextBox.Bounds

    If Justification = DialogJustification.Centered Then
      CenterPrompt()
    Else
      LeftJustPrompt()
    End If

    CenterWidget()
  End Sub
#End Region

#Region "Friend Definitions"
  ''' <summary>
  ''' Read as a spec string built from the stored handle; written by creating a font from the spec
  ''' and applying it through SetFont, which also resizes the host.
  ''' </summary>
  Public Property FONTS() As String
    Get
      Return WidgetManagement.WidgetGetFontSpec(m_hFont)
    End Get
    Set(ByVal Value As String)
      SetFont(WidgetManagement.WidgetCreateFont(Value, m_hFont))
    End Set
  End Property

  ''' <summary>
  ''' Alias for FONTS under the name listed in VisibleProperties, so the font appears in filtered
  ''' property lists.
  ''' </summary>
  Public Property FontSize() As String
    Get
      Return FONTS
    End Get
    Set(ByVal Value As String)
      FONTS = Value
    End Set
  End Property
#End Region

#Region "Properties"

  ''' <summary>
  ''' FilterProperties - filter property descriptor
  ''' </summary>
  ''' <param name="pdc">A property descriptor collection.</param>
  ''' <returns>The filtered collection</returns>
  ''' <remarks></remarks>
  Private Function FilterProperties( _
    ByVal pdc As PropertyDescriptorCollection) _
    As PropertyDescriptorCollection

    ' The returned collection keeps the order of pdc, not of VisibleProperties. Whitelisted names
    ' with no matching descriptor are silently absent, and an empty pdc gives an empty result.
    Dim oList As New List(Of String)

    ' Create a clone of the property descriptor list
    ' so the full set of properties isn't displayed
    For Each sName As String In VisibleProperties
      oList.Add(sName)
    Next
    Dim pdcFiltered = New PropertyDescriptorCollection({})
    For Each pd As PropertyDescriptor In pdc

      If oList.Contains(pd.Name) Then
        pdcFiltered.Add(pd)
      End If
    Next
    Return pdcFiltered

  End Function ' FilterProperties

  ' Pass through for WidgetControl
  Public Function GetAttributes() As AttributeCollection _
      Implements ICustomTypeDescriptor.GetAttributes
    ' Passing True as noCustomTypeDesc makes TypeDescriptor read the type's own metadata instead
    ' of calling back into these methods, which would recurse without end.
    Return TypeDescriptor.GetAttributes(Me, True)
  End Function

  Public Function GetClassName() As String _
      Implements ICustomTypeDescriptor.GetClassName
    Return TypeDescriptor.GetClassName(Me, True)
  End Function

  Public Function GetComponentName() As String _
      Implements ICustomTypeDescriptor.GetComponentName
    Return TypeDescriptor.GetComponentName(Me, True)
  End Function

  Public Function GetConverter() As TypeConverter _
      Implements ICustomTypeDescriptor.GetConverter
    Return TypeDescriptor.GetConverter(Me, True)
  End Function

  Public Function GetDefaultEvent() As EventDescriptor _
      Implements ICustomTypeDescriptor.GetDefaultEvent
    Return TypeDescriptor.GetDefaultEvent(Me, True)
  End Function

  Public Function GetDefaultProperty() As PropertyDescriptor _
      Implements ICustomTypeDescriptor.GetDefaultProperty
    Return TypeDescriptor.GetDefaultProperty(Me, True)
  End Function

  Public Function GetEditor(ByVal editorBaseType As Type) As Object _
      Implements ICustomTypeDescriptor.GetEditor
    Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
  End Function

  Public Function GetEvents( _
    ByVal attributes() As Attribute) As EventDescriptorCollection _
      Implements ICustomTypeDescriptor.GetEvents
    Return TypeDescriptor.GetEvents(Me, attributes, True)
  End Function

  Public Function GetEvents() As EventDescriptorCollection _
      Implements ICustomTypeDescriptor.GetEvents
    Return TypeDescriptor.GetEvents(Me, True)
  End Function

  Public Overloads Function GetProperties( _
    ByVal attributes() As Attribute) As PropertyDescriptorCollection _
      Implements ICustomTypeDescriptor.GetProperties
    ' Both GetProperties overloads go through FilterProperties, so attribute-filtered and
    ' unfiltered queries see the same whitelist.
    Return FilterProperties(TypeDescriptor.GetProperties(Me, attributes, True))
  End Function

  Public Overloads Function GetProperties() As PropertyDescriptorCollection _
      Implements ICustomTypeDescriptor.GetProperties
    Return FilterProperties(TypeDescriptor.GetProperties(Me, True))
  End Function

  Public Function GetPropertyOwner( _
    ByVal pd As PropertyDescriptor) As Object _
      Implements ICustomTypeDescriptor.GetPropertyOwner
    ' Every descriptor acts on this control itself, including those for text-box pass-through
    ' properties.
    Return Me
  End Function

  Private ReadOnly Property ImmediateParentForm() As WidgetDialog
    Get
      ' FindForm walks up the parent chain on each access. TryCast yields Nothing when the control
      ' is not hosted or the form is not a WidgetDialog.
      Return TryCast(MyBase.FindForm(), WidgetDialog)
    End Get
  End Property

  Public Property Maximizable() As Boolean Implements IDialogAttributes.Maximizable
    Set(ByVal Value As Boolean)
      If ImmediateParentForm Is Nothing = False Then
        ImmediateParentForm.Maximizable = Value
      End If
    End Set
    Get
      ' With no host the getter falls through and returns False, the default Boolean.
      ' DefaultButton and DialogButtons fall through the same way to 0 and Nothing.
      If Me.ImmediateParentForm Is Nothing = False Then
        Return Me.ImmediateParentForm.Maximizable
      End If
    End Get
  End Property

  Public Property Minimizable() As Boolean Implements IDialogAttributes.Minimizable
    Set(ByVal Value As Boolean)
      If ImmediateParentForm Is Nothing = False Then
        ImmediateParentForm.Minimizable = Value
      End If
    End Set
    Get
      If Me.ImmediateParentForm Is Nothing = False Then
        Return Me.ImmediateParentForm.Minimizable
      End If
    End Get
  End Property

  Public Property Movable() As Boolean Implements IDialogAttributes.Movable
    Set(ByVal Value As Boolean)
      If ImmediateParentForm Is Nothing = False Then
        ImmediateParentForm.Movable = Value
      End If

    End Set
    Get
      If ImmediateParentForm Is Nothing = False Then
        Return ImmediateParentForm.Movable
      End If
    End Get
  End Property

  Public Property Resizable() As Boolean Implements IDialogAttributes.Resizable
    Set(ByVal Value As Boolean)
      If ImmediateParentForm Is Nothing = False Then
        ImmediateParentForm.Resizable = Value
      End If
    End Set
    Get
      If Me.ImmediateParentForm Is Nothing = False Then
        Return Me.ImmediateParentForm.Resizable
      End If
    End Get
  End Property

  Public Property SystemMenu() As String() Implements IDialogAttributes.SystemMenu
    Set(ByVal Value As String())
      If ImmediateParentForm Is Nothing = False Then
        ImmediateParentForm.SystemMenu = Value
      End If
    End Set
    Get
      If Me.ImmediateParentForm Is Nothing = False Then
        Return Me.ImmediateParentForm.SystemMenu
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public Property S_SYS_MENU() As String Implements IDialogAttributes.S_SYS_MENU
    Get
      ' Reads only the first menu entry, or an empty string when the menu is Nothing or empty.
      If SystemMenu Is Nothing OrElse SystemMenu.Length = 0 Then
        Return String.Empty
      Else
        Return SystemMenu(0)
      End If
    End Get
    Set(ByVal value As String)
      ' Writing replaces the whole menu with a one-item array. Example: a two-entry menu becomes a
      ' single entry holding the new value.
      Dim menus As New List(Of String)
      menus.Add(value)
      SystemMenu = menus.ToArray
    End Set
  End Property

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
      If Me.ImmediateParentForm Is Nothing = False Then
        Return Me.ImmediateParentForm.SystemMenuCount
      Else
        Return 0
      End If

    End Get
  End Property

  Public ReadOnly Property SystemMenuEvent() As Integer Implements IDialogAttributes.SystemMenuEvent
    Get
      If Me.ImmediateParentForm Is Nothing = False Then
        Return Me.ImmediateParentForm.SystemMenuEvent
      Else
        Return 0
      End If
    End Get
  End Property

  Public Property Title() As String Implements IDialogAttributes.Title
    Set(ByVal Value As String)
      If ImmediateParentForm Is Nothing = False Then
        ImmediateParentForm.Title = Value
      End If
    End Set
    Get
      If Me.ImmediateParentForm Is Nothing = False Then
        Return Me.ImmediateParentForm.Title
      Else
        ' Without a host, the title reads as an empty string, while SystemMenu reads as Nothing and
        ' the counts read as 0.
        Return String.Empty
      End If
    End Get
  End Property

  ' Need a way to perform widget layout after all widgets have been added
  Public Shadows Sub FinalizeLayout() Implements IDialog.FinalizeLayout
    ' Layout is suspended so the several moves and resizes apply as one pass, then PerformLayout
    ' forces that pass. ImmediateParentForm is used without a Nothing check, so this needs a
    ' WidgetDialog host.
    Me.SuspendLayout()
    If Me.ImmediateParentForm.AutoSize = True Then
      AutoSizeAdjust()
    Else  ' fixed size
      FixedSizeAdjust()
    End If
    Me.ResumeLayout()
    Me.PerformLayout()
  End Sub

#Region "AttributeInterface"
  Default Public Property Attribute( _
    ByVal name As String) As Object _
      Implements IDialogAttributes.Attribute
    Get
      Return _
        WidgetSharedLibrary.Attribute(Me, name)
    End Get
    Set(ByVal value As Object)
      ' Only FONT is intercepted, in any letter case, and the value must be a Font or DirectCast
      ' throws InvalidCastException. The getter does not intercept FONT, so reading goes to the
      ' shared library.
      If name.ToUpper() = "FONT" Then
        SetFont(DirectCast(value, Font))
      Else
        WidgetSharedLibrary.Attribute(Me, name) = value
      End If
    End Set
  End Property

  Private Sub SetFont(ByVal value As Font)
    ' Image box size and label padding are saved before the font change, which can rescale child
    ' controls, and restored afterwards. This needs a loaded image and a host.
    Dim imgSize As Size = m_ImageBox.Image.Size
    Dim labelPadding As Padding = m_Label.Padding ' Required because of AutoSize
    MyBase.Font = value
    Me.ImmediateParentForm.Font = value
    m_ImageBox.Size = imgSize
    m_Label.Padding = labelPadding
    ' The host adjusts its buttons after the font change.
    ImmediateParentForm.AdjustBPSize()
  End Sub

  Public ReadOnly Property AttributeType( _
    ByVal name As String) As Type _
      Implements IDialogAttributes.AttributeType
    Get
      Return _
        WidgetSharedLibrary.AttributeType(Me, name)
    End Get
  End Property

  Public ReadOnly Property HasAttribute( _
    ByVal name As String) As Boolean _
      Implements IDialogAttributes.HasAttribute
    Get
      Return _
        WidgetSharedLibrary.HasAttribute(Me, name)
    End Get
  End Property
#End Region ' AttributeInterface

  Public Shared ReadOnly Property WidgetName() As String
    Get
      ' Fixed widget type name, available without an instance.
      Return "STRING"
    End Get
  End Property


  Public Property DefaultButton() As Integer Implements IDialog.DefaultButton
    Set(ByVal Value As Integer)
      If Me.ImmediateParentForm Is Nothing = False Then
        Me.ImmediateParentForm.DefaultButton = Value
      End If
    End Set
    Get
      If Me.ImmediateParentForm Is Nothing = False Then
        Return Me.ImmediateParentForm.DefaultButton
      End If
    End Get
  End Property


  Public Property DialogButtons() As String() Implements IDialog.DialogButtons
    Set(ByVal Value As String())
      If Me.ImmediateParentForm Is Nothing = False Then
        Me.ImmediateParentForm.DialogButtons = Value
      End If
    End Set
    Get
      If Me.ImmediateParentForm Is Nothing = False Then
        Return Me.ImmediateParentForm.DialogButtons
      End If
    End Get
  End Property

  Public ReadOnly Property DefaultButtons() As String() _
         Implements IDialog.DefaultButtons
    Get
      ' A new array is built on each call, so callers may change it without affecting later reads.
      Dim b(1) As String
      b(0) = "OK"
      b(1) = "Cancel"
      Return b
    End Get
  End Property

  Public Overrides Property AutoScroll() As Boolean
    Set(ByVal Value As Boolean)
      ' Routed to the text box, so this control's own scrolling setting stays untouched.
      m_TextBox.AutoScroll = Value
    End Set
    Get
      Return m_TextBox.AutoScroll
    End Get
  End Property

  Public Property Background() As System.Drawing.Color _
    Implements WidgetControl.IDialogAttributes.Background
    Set(ByVal Value As System.Drawing.Color)
      ' The colour is written to both the host and the text box but read back from the host only.
      ' No host check is made.
      ImmediateParentForm.BackColor = Value
      m_TextBox.Background = Value
    End Set
    Get
      Return ImmediateParentForm.BackColor
    End Get
  End Property

  Public Property Border() As Boolean _
    Implements WidgetControl.IDialogAttributes.Border
    Set(ByVal Value As Boolean)
      m_TextBox.Border = Value
    End Set
    Get
      Return m_TextBox.Border
    End Get
  End Property

  Public Property Closeable() As Boolean _
    Implements WidgetControl.IDialog.Closeable
    Set(ByVal Value As Boolean)
      ' Unlike most window settings here, Closeable, X and Y use the host without a Nothing check.
      ImmediateParentForm.Closeable = Value
    End Set
    Get
      Return ImmediateParentForm.Closeable
    End Get
  End Property

  Public Property Columns() As Integer _
    Implements WidgetControl.IDialog.Columns
    Set(ByVal Value As Integer)
      m_TextBox.Columns = Value
    End Set
    Get
      Return m_TextBox.Columns
    End Get
  End Property

  Public Property ConvertCase() As String
    Set(ByVal Value As String)
      m_TextBox.ConvertCase = Value
    End Set
    Get
      Return m_TextBox.ConvertCase
    End Get
  End Property

  Public WriteOnly Property CopySelection() As Boolean
    Set(ByVal Value As Boolean)
      m_TextBox.CopySelection = Value
    End Set
  End Property

  Public Property CursorPosition() As Integer
    Set(ByVal Value As Integer)
      ' The cursor position is the text box's selection start.
      m_TextBox.SelectionStart = Value
    End Set
    Get
      Return m_TextBox.SelectionStart
    End Get
  End Property

  Public WriteOnly Property CutSelection() As Boolean
    Set(ByVal Value As Boolean)
      m_TextBox.CutSelection = Value
    End Set
  End Property

  Public WriteOnly Property DeleteSelection() As Boolean
    Set(ByVal Value As Boolean)
      m_TextBox.DeleteSelection = Value
    End Set
  End Property

  Public Shadows WriteOnly Property HorizontalScroll() As Integer
    Set(ByVal Value As Integer)
      m_TextBox.HorizontalScroll = Value
    End Set
  End Property

  Public Overloads Property Justification() As _
    WidgetControl.DialogJustification _
      Implements WidgetControl.IDialog.Justification
    Set(ByVal Value As WidgetControl.DialogJustification)
      ' Values other than Centered and LeftJustified leave the alignment unchanged. Both layout
      ' methods read this property to choose between CenterPrompt and LeftJustPrompt.
      Select Case Value
        Case DialogJustification.Centered
          m_Label.TextAlign = ContentAlignment.TopCenter
        Case DialogJustification.LeftJustified
          m_Label.TextAlign = ContentAlignment.TopLeft
      End Select
    End Set
    Get
      ' Any alignment other than TopLeft reads back as Centered.
      If m_Label.TextAlign = ContentAlignment.TopLeft Then
        Return DialogJustification.LeftJustified
      Else
        Return DialogJustification.Centered
      End If
    End Get
  End Property

  Public ReadOnly Property Line() As String
    Get
      Return m_TextBox.Line
    End Get
  End Property

  Public ReadOnly Property LineLength() As Integer
    Get
      Return m_TextBox.LineLength
    End Get
  End Property

  Public Property LineNumber() As Integer
    Set(ByVal Value As Integer)
      m_TextBox.LineNumber = Value
    End Set
    Get
      Return m_TextBox.LineNumber
    End Get
  End Property

  Public ReadOnly Property Lines() As Integer
    Get
      Return m_TextBox.Lines
    End Get
  End Property

  Public Property MaximumLength() As Integer
    Set(ByVal Value As Integer)
      m_TextBox.MaximumLength = Value
    End Set
    Get
      Return m_TextBox.MaximumLength
    End Get
  End Property

  Public Property Modified() As Boolean
    Set(ByVal Value As Boolean)
      m_TextBox.Modified = Value
    End Set
    Get
      Return m_TextBox.Modified
    End Get
  End Property

  Public Property Multiline() As Boolean
    Set(ByVal Value As Boolean)
      m_TextBox.Multiline = Value
    End Set
    Get
      Return m_TextBox.Multiline
    End Get
  End Property


  Public Property PasswordCharacter() As String
    Set(ByVal Value As String)
      m_TextBox.PasswordCharacter = Value
    End Set
    Get
      Return m_TextBox.PasswordCharacter
    End Get
  End Property

  Public WriteOnly Property Paste() As Boolean
    Set(ByVal Value As Boolean)
      ' Every assignment, whatever its value, passes True to the text box.
      m_TextBox.Paste = True
    End Set
  End Property

  Public Property Pen() As System.Drawing.Color _
    Implements WidgetControl.IDialog.Pen
    Set(ByVal Value As System.Drawing.Color)
      ' The colour goes to both the label and the text box; reading returns the text box's value.
      m_Label.ForeColor = Value
      m_TextBox.Pen = Value
    End Set
    Get
      Return m_TextBox.Pen
    End Get
  End Property

  Public WriteOnly Property ReadFile() As String
    Set(ByVal Value As String)
      m_TextBox.ReadFile = Value
    End Set
  End Property

  Public Property Rows() As Integer _
    Implements WidgetControl.IDialog.Rows
    Set(ByVal Value As Integer)
      m_TextBox.Rows = Value
    End Set
    Get
      Return m_TextBox.Rows
    End Get
  End Property

  Public Property Scrollbars() As Boolean
    Set(ByVal Value As Boolean)
      m_TextBox.Scrollbars = Value
    End Set
    Get
      Return m_TextBox.Scrollbars
    End Get
  End Property

  Public WriteOnly Property Search() As String
    Set(ByVal Value As String)
      m_TextBox.Search = Value
    End Set
  End Property

  Public Property Selection() As String
    Set(ByVal Value As String)
      m_TextBox.Selection = Value
    End Set
    Get
      Return m_TextBox.Selection
    End Get
  End Property

  Public Property SelectionLength() As Integer
    Set(ByVal Value As Integer)
      m_TextBox.SelectionLength = Value
    End Set
    Get
      Return m_TextBox.SelectionLength
    End Get
  End Property


  Public ReadOnly Property TextLength() As Integer
    Get
      Return m_TextBox.TextLength
    End Get
  End Property

  Public Shadows Property Width() As Integer _
    Implements WidgetControl.IDialogAttributes.Width
    Set(ByVal Value As Integer)
      If Me.ImmediateParentForm Is Nothing = False Then
        ' Giving an explicit width turns off the host's AutoSize, so the next FinalizeLayout takes
        ' the fixed-size path. Height does the same.
        Me.ImmediateParentForm.AutoSize = False
        Me.ImmediateParentForm.Width = Value
      Else
        MyBase.ParentForm.Width = Value
      End If
    End Set
    Get
      If Me.ImmediateParentForm Is Nothing = False Then
        Return Me.ImmediateParentForm.Width
      Else
        ' Without a host, this control's own width is reported instead of a form's.
        Return MyBase.Width
      End If
    End Get
  End Property

  Public Shadows Property Height() As Integer _
    Implements WidgetControl.IDialogAttributes.Height

    Set(ByVal Value As Integer)
      If Me.ImmediateParentForm Is Nothing = False Then
        Me.ImmediateParentForm.AutoSize = False
        Me.ImmediateParentForm.Height = Value
      Else
        MyBase.ParentForm.Height = Value
      End If
    End Set
    Get
      If Me.ImmediateParentForm Is Nothing = False Then
        Return Me.ImmediateParentForm.Height
      Else
        Return MyBase.Height
      End If
    End Get
  End Property

  Public Property Value() As WidgetControl.StringOrStringArray
    Set(ByVal Value As WidgetControl.StringOrStringArray)
      ' Value, S_TEXT and A_TEXT all pass straight through to the text box: the combined
      ' string-or-array form, the single string and the array form.
      m_TextBox.Value = Value
    End Set
    Get
      Return m_TextBox.Value
    End Get
  End Property

  Public Property S_TEXT() As String
    Set(ByVal Value As String)
      m_TextBox.S_TEXT = Value
    End Set
    Get
      Return m_TextBox.S_TEXT
    End Get
  End Property
  Public Property A_TEXT() As String()
    Set(ByVal Value As String())
      m_TextBox.A_TEXT = Value
    End Set
    Get
      Return m_TextBox.A_TEXT
    End Get
  End Property

  Public Shadows WriteOnly Property VerticalScroll() As Integer
    Set(ByVal Value As Integer)
      m_TextBox.VerticalScroll = Value
    End Set
  End Property

  Public WriteOnly Property Writefile() As String
    Set(ByVal Value As String)
      m_TextBox.Writefile = Value
    End Set
  End Property

  Public Shadows Property X() As Integer _
    Implements WidgetControl.IDialogAttributes.X
    Set(ByVal Value As Integer)
      ' Manual start position keeps the assigned location from being replaced when the form is
      ' shown. Only X changes; the current Y is kept.
      ImmediateParentForm.StartPosition = FormStartPosition.Manual
      ImmediateParentForm.Location = New Point(Value, ImmediateParentForm.Location.Y)
    End Set
    Get
      Return ImmediateParentForm.Location.X
    End Get
  End Property

  Public Shadows Property Y() As Integer _
    Implements WidgetControl.IDialogAttributes.Y
    Set(ByVal Value As Integer)
      ' Like X, this switches to manual placement and keeps the other coordinate.
      ImmediateParentForm.StartPosition = FormStartPosition.Manual
      ImmediateParentForm.Location = New Point(ImmediateParentForm.Location.X, Value)
    End Set
    Get
      Return Me.ImmediateParentForm.Location.Y
    End Get
  End Property

  Public Property PromptString() As String Implements IDialog.PromptString
    Get
      ' FinalizeLayout measures the label's current bounds, so prompt changes made after layout
      ' are not reflected in placement until it runs again.
      Return m_Label.Text
    End Get
    Set(ByVal value As String)
      m_Label.Text = value
    End Set
  End Property


#Region "Interface stubs"

  Public Property RestoreScreen() As Boolean
    Get
      ' Always reads False, and writes are ignored.
      Return False
    End Get
    Set(ByVal value As Boolean)
      ' no-op
    End Set
  End Property

#End Region ' Interface stubs

#End Region
End Class
