' Hosts a prompt label, an image and a list box inside a dialog form, and lays them out to fit
' either a growing or a fixed-size host. FinalizeLayout picks AutoSizeAdjust or FixedSizeAdjust,
' and both end by running the justification helpers and CenterWidget on the host's current bounds.
' Most public properties forward to the inner list box or to the hosting WidgetDialog found
' through ImmediateParentForm. Host-backed getters fall back to a default when there is no such
' host. The ICustomTypeDescriptor members narrow the exposed properties to the VisibleProperties
' whitelist.
Imports WidgetControl
Imports WList
Imports System.ComponentModel

Public Class DList
    Implements System.ComponentModel.ICustomTypeDescriptor, WidgetControl.IDialog, WidgetControl.IDialogAttributes

    ''' <summary>
    ''' Designer positions of the label and list, captured once in the constructor. Both layout
    ''' passes restore them first, so repeated FinalizeLayout calls start from the same place
    ''' instead of building on the previous pass's moves.
    ''' </summary>
    Private m_LabelAnchor, m_ListBoxAnchor As Point
    ''' <summary>
    ''' Font handle shared by the FONTS getter and setter. The setter hands it to WidgetCreateFont
    ''' along with the spec, and the getter turns it back into a spec string.
    ''' </summary>
    Private m_hFont As IntPtr = IntPtr.Zero

    Public Sub New()
        InitializeComponent()
        ' Read after InitializeComponent, because only then do the child controls exist and hold
        ' their designed locations.
        m_LabelAnchor = m_Label.Location
        m_ListBoxAnchor = m_ListBox.Location
    End Sub

    Private Sub DList_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Focus is not set inside Load itself. The timer moves it to the list on a later tick,
        ' once the load handler has returned.
        SetFocusTimer.Start()
    End Sub

    Private Sub SetFocusTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SetFocusTimer.Tick
        m_ListBox.Select()
        ' Stopping inside the first tick means focus is moved to the list once only, not
        ' repeatedly while the dialog is open.
        SetFocusTimer.Stop()
    End Sub

    ''' <summary>
    ''' Moves the prompt so it sits horizontally centred in the host's client area. The prompt's
    ''' vertical position stays as it is.
    ''' </summary>
    Private Sub CenterPrompt()
        Dim rPform, rImage As Rectangle
        Dim rPrmpt As Rectangle
        Dim rWidget As Rectangle

        Dim halfWidth As Integer
        Dim halfPromptWidth As Integer
        Dim widgOffset As Integer
        Dim clientOffset As Integer
        Dim left As Integer
        Dim top As Integer

        rPform = ImmediateParentForm.ClientRectangle
        rImage = m_ImageBox.Bounds
        rPrmpt = m_Label.Bounds
        rWidget = Bounds
        ' CInt on a Double uses banker's rounding, so a width of 401 gives 200.5, which rounds to
        ' 200.
        halfWidth = CInt(rWidget.Size.Width / 2)
        halfPromptWidth = CInt(rPrmpt.Size.Width / 2)
        widgOffset = halfWidth - halfPromptWidth
        ' Example: control width 400, prompt width 120, client width 440. halfWidth is 200 and
        ' halfPromptWidth is 60, so widgOffset is 140. clientOffset is 20, which puts left at 160.
        clientOffset = CInt((rPform.Width - rWidget.Width) / 2)
        left = widgOffset + clientOffset
        top = rPrmpt.Y
        ' The prompt is moved only when the computed left lies to the right of its current X, or
        ' when the prompt's top lies below the image's bottom. Otherwise it keeps its position.
        If (left > rPrmpt.X) Or (top > rImage.Bottom) Then
            m_Label.Location = New Point(left, rPrmpt.Y)
        End If
    End Sub

    ''' <summary>
    ''' Centres the list horizontally using the same arithmetic as CenterPrompt. It also places the
    ''' list directly under the prompt, so it must run after the prompt has reached its final
    ''' position.
    ''' </summary>
    Private Sub CenterWidget()
        Dim rPform, rWidget, rPrmpt, rlWidg As Rectangle

        Dim halfWidth As Integer
        Dim halfListWidth As Integer
        Dim widgOffset As Integer
        Dim clientOffset As Integer
        Dim left As Integer
        Dim top As Integer

        rPform = ImmediateParentForm.ClientRectangle
        rWidget = Bounds
        rPrmpt = m_Label.Bounds
        rlWidg = m_ListBox.Bounds

        halfWidth = CInt(rWidget.Size.Width / 2)
        halfListWidth = CInt(rlWidg.Size.Width / 2)
        widgOffset = halfWidth - halfListWidth
        clientOffset = CInt((rPform.Width - rWidget.Width) / 2)
        left = widgOffset + clientOffset
        top = rPrmpt.Bottom
        m_ListBox.Location = New Point(left, top)
    End Sub

    ''' <summary>
    ''' Restores only the designed X of the prompt and keeps whatever Y the layout pass has just
    ''' given it.
    ''' </summary>
    Private Sub LeftJustPrompt()
        m_Label.Location = New Point(m_LabelAnchor.X, m_Label.Location.Y)
    End Sub

    ''' <summary>
    ''' Layout for a host that grows to fit. It works out the height and width the prompt and list
    ''' need, asks the host to inflate by the difference, then centres the prompt-plus-list block
    ''' vertically in the resulting control.
    ''' </summary>
    Private Sub AutoSizeAdjust()
        m_Label.Location = m_LabelAnchor
        m_ListBox.Location = m_ListBoxAnchor

        Dim rPForm, rImage, rPrmpt, rlWidg As Rectangle
        Dim rWidget As Rectangle
        Dim heightDelta, widthDelta As Integer
        Const ImageToPromptGutter As Integer = 4
        Dim neededWidth As Integer
        Dim imageOverlap As Integer
        Dim neededHeight As Integer = 0
        Dim controlHeight As Integer
        Dim horizontalMargin = 36

        rPForm = ImmediateParentForm.Bounds
        rWidget = Bounds
        rImage = m_ImageBox.Bounds
        rPrmpt = m_Label.Bounds
        rlWidg = m_ListBox.Bounds

        ' Example: prompt Y 8, prompt height 20, list height 150. That gives 8 + 20 + 150 + 10 =
        ' 188.
        neededHeight = neededHeight + rPrmpt.Y
        neededHeight = neededHeight + rPrmpt.Height
        neededHeight = neededHeight + rlWidg.Height
        neededHeight = neededHeight + 10

        ' When the list top falls within the 4-pixel gutter below the image, the overlap is added
        ' twice. Example: image bottom 40 and list top 28 give 40 - 28 + 4 = 16, so 32 is added.
        If (rlWidg.Top < (rImage.Bottom + ImageToPromptGutter)) Then
            imageOverlap = rImage.Bottom - rlWidg.Top + ImageToPromptGutter
            neededHeight = neededHeight + imageOverlap * 2
        End If

        neededWidth = 0
        ' The wider of prompt and list sets the width, plus a 36-pixel margin on each side. For
        ' example, a 300-wide list gives 372.
        neededWidth = neededWidth + _
                             Math.Max(rPrmpt.Width, rlWidg.Width)
        neededWidth = neededWidth + horizontalMargin * 2
        ' The height delta is measured against this control's height, but the width delta is
        ' measured against the host form's width, and both are passed to AutoSizeInflate.
        heightDelta = neededHeight - rWidget.Height
        widthDelta = neededWidth - rPForm.Width
        ImmediateParentForm.AutoSizeInflate(widthDelta, heightDelta)

        ' Bounds are read again because AutoSizeInflate has just resized the host and, through it,
        ' this control.
        rPForm = ImmediateParentForm.Bounds
        rWidget = Bounds

        Dim Prompt_listbox_height As Integer
        Prompt_listbox_height = rPrmpt.Height + rlWidg.Height
        controlHeight = rWidget.Height
        Dim TopOffset As Integer
        ' Example: control height 240 and prompt-plus-list height 170 give 120 - 85 = 35 as the
        ' prompt's top.
        TopOffset = CInt(controlHeight / 2 - Prompt_listbox_height / 2)

        m_Label.Location = New Point(rPrmpt.X, TopOffset)
        rPrmpt = m_Label.Bounds
        ' rlWidg.X still holds the designed X. CenterWidget moves the list horizontally
        ' afterwards.
        m_ListBox.Location = New Point(rlWidg.X, rPrmpt.Bottom)
        rlWidg = m_ListBox.Bounds
        If Justification = DialogJustification.Center Then
            CenterPrompt()

        Else
            LeftJustPrompt()
        End If
        CenterWidget()

    End Sub

    ''' <summary>
    ''' Layout for a host whose size is fixed. The prompt keeps its size, and the list is stretched
    ''' to fill what remains, capped when Rows was set explicitly. The block is then centred
    ''' vertically, but never allowed to ride up over the image.
    ''' </summary>
    Private Sub FixedSizeAdjust()
        m_Label.Location = m_LabelAnchor
        m_ListBox.Location = m_ListBoxAnchor

        Dim rPForm, rPrmpt, rlWidg, rImage As Rectangle
        Dim rWidget As Rectangle
        Dim overflow As Integer
        Const ImageToPromptGutter As Integer = 5
        Dim listHeight As Integer
        Dim listWidth As Integer
        Dim imageShortfall As Integer

        rPForm = ImmediateParentForm.Bounds
        rWidget = Bounds
        rPrmpt = m_Label.Bounds
        rlWidg = m_ListBox.Bounds
        rImage = m_ImageBox.Bounds
        ' A prompt wider than the control still grows the host sideways by exactly the overflow.
        ' The height is left unchanged.
        If rPrmpt.Right > (rWidget.Right) Then
            overflow = rPrmpt.Right - rWidget.Right
            ImmediateParentForm.AutoSizeInflate(overflow, 0)

            rPForm = ImmediateParentForm.Bounds
            rWidget = Bounds
        End If
        ' Starts from the control height and removes the space down to the prompt's bottom.
        ' Example: height 240, prompt Y 8, prompt height 20 leaves 212.
        listHeight = rWidget.Height
        listHeight = listHeight - rPrmpt.Y
        listHeight = listHeight - rPrmpt.Height

        ' A prompt ending inside the 5-pixel gutter below the image costs twice the shortfall.
        ' Example: image bottom 40 and prompt bottom 28 remove (45 - 28) * 2 = 34.
        If (rPrmpt.Bottom < (rImage.Bottom + ImageToPromptGutter)) Then
            imageShortfall = (rImage.Bottom + ImageToPromptGutter - rPrmpt.Bottom) * 2
            listHeight = listHeight - imageShortfall
        End If

        ' When Rows was assigned, the list's current height acts as a ceiling, so the fill never
        ' makes it taller than the requested rows.
        If m_RowsSet Then
            If listHeight > m_ListBox.Size.Height Then
                listHeight = m_ListBox.Size.Height
            End If
        End If

        listWidth = rWidget.Width
        ' The list is 20 pixels narrower than the control, and CenterWidget later splits that
        ' space evenly between the sides.
        listWidth = listWidth - 20
        m_ListBox.Size = New System.Drawing.Size(listWidth, listHeight)
        rlWidg = m_ListBox.Bounds
        Dim Prompt_listbox_Height As Integer
        Prompt_listbox_Height = rPrmpt.Height + rlWidg.Height
        Dim controlHeight As Integer = rWidget.Height
        Dim TopOffset As Integer

        TopOffset = CInt(controlHeight / 2 - Prompt_listbox_Height / 2)
        ' Pushes the block down so the prompt's bottom clears the image plus gutter. Example:
        ' TopOffset 10, prompt height 20 and image bottom 40 give 30 < 45, so TopOffset becomes
        ' 25.
        If (TopOffset + rPrmpt.Height < (rImage.Bottom + ImageToPromptGutter)) Then
            TopOffset = TopOffset + _
               (rImage.Bottom + ImageToPromptGutter - _
               (TopOffset + rPrmpt.Height))
        End If
        m_Label.Location = New Point(rPrmpt.X, TopOffset)
        rPrmpt = m_Label.Bounds
        m_ListBox.Location = New Point(rlWidg.X, rPrmpt.Bottom)
        rlWidg = m_ListBox.Bounds
        If Justification = DialogJustification.Center Then
            CenterPrompt()
        Else
            LeftJustPrompt()
        End If
        CenterWidget()

    End Sub

    ''' <summary>
    ''' Font as a spec string. Setting it builds a Font through WidgetCreateFont and applies it with
    ''' SetFont, so the layout-preserving steps there also run.
    ''' </summary>
    Public Property FONTS() As String
        Get
            Return WidgetGetFontSpec(m_hFont)
        End Get
        Set(ByVal value As String)
            Dim fnt As Font = WidgetCreateFont(value, m_hFont)
            SetFont(fnt)
        End Set
    End Property

    ''' <summary>
    ''' Alias for FONTS. It is this name, not FONTS, that appears in VisibleProperties and so in the
    ''' filtered descriptor.
    ''' </summary>
    Public Property FontSize() As String
        Get
            Return FONTS
        End Get
        Set(ByVal value As String)
            FONTS = value
        End Set
    End Property

    ''' <summary>
    ''' Whitelist of property names exposed through GetProperties. Names are matched exactly and
    ''' case-sensitively against descriptor names.
    ''' </summary>
    Dim VisibleProperties As String() = {"Background", "Border", "Closeable", _
                                          "Columns", "Height", "HelpFile", "HelpTopic", _
                                          "InsideHeight", "InsideWidth", "ItemCount", "Items", _
                                          "Maximizable", "Minimizable", "Movable", "MultiSelect", _
                                          "Pen", "Resizable", "Rows", "Selection", _
                                          "Sensitive", "StackingOrder", _
                                          "SystemMenu", "SystemMenuCount", "SystemMenuEvent", _
                                          "TabStop", "Title", "TopItem", "UserData", "Version", _
                                          "Visible", "Width", "X", "Y", "Location", "Size", "FontSize"}
    ''' <summary>
    ''' Copies only descriptors whose Name appears in VisibleProperties into a new collection,
    ''' keeping their original order. Whitelisted names with no matching property are simply absent.
    ''' </summary>
    Private Function FilterProperties(ByVal pdc As PropertyDescriptorCollection) As PropertyDescriptorCollection
        Dim VisProps As New List(Of String)
        For Each s In VisibleProperties
            VisProps.Add(s)
        Next
        Dim pdc_f As New PropertyDescriptorCollection({})
        For Each p As PropertyDescriptor In pdc
            If VisProps.Contains(p.Name) Then
                pdc_f.Add(p)
            End If
        Next
        Return pdc_f
    End Function

    Public Overloads Function GetAttributes() As System.ComponentModel.AttributeCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetAttributes
        ' Passing True makes TypeDescriptor ignore this class's ICustomTypeDescriptor
        ' implementation, so these delegating members do not call back into themselves.
        Return TypeDescriptor.GetAttributes(Me, True)
    End Function

    Public Overloads Function GetClassName() As String Implements System.ComponentModel.ICustomTypeDescriptor.GetClassName
        Return TypeDescriptor.GetClassName(Me, True)
    End Function

    Public Overloads Function GetComponentName() As String Implements System.ComponentModel.ICustomTypeDescriptor.GetComponentName
        Return TypeDescriptor.GetComponentName(Me, True)
    End Function

    Public Overloads Function GetConverter() As System.ComponentModel.TypeConverter Implements System.ComponentModel.ICustomTypeDescriptor.GetConverter
        Return TypeDescriptor.GetConverter(Me, True)
    End Function

    Public Overloads Function GetDefaultEvent() As System.ComponentModel.EventDescriptor Implements System.ComponentModel.ICustomTypeDescriptor.GetDefaultEvent
        Return TypeDescriptor.GetDefaultEvent(Me, True)
    End Function

    Public Overloads Function GetDefaultProperty() As System.ComponentModel.PropertyDescriptor Implements System.ComponentModel.ICustomTypeDescriptor.GetDefaultProperty
        Return TypeDescriptor.GetDefaultProperty(Me, True)
    End Function

    Public Overloads Function GetEditor(ByVal editorBaseType As System.Type) As Object Implements System.ComponentModel.ICustomTypeDescriptor.GetEditor
        Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function

    Public Overloads Function GetEvents(ByVal attributes() As System.Attribute) As System.ComponentModel.EventDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, attributes, True)
    End Function

    Public Overloads Function GetEvents() As System.ComponentModel.EventDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)
    End Function

    Public Overloads Function GetProperties(ByVal attributes() As System.Attribute) As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
        ' The attribute filter is applied first by TypeDescriptor, and the name whitelist is
        ' applied on top of it.
        Dim pdc As PropertyDescriptorCollection = TypeDescriptor.GetProperties(Me, attributes, True)
        Return FilterProperties(pdc)
    End Function

    Public Overloads Function GetProperties() As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
        Dim pdc As PropertyDescriptorCollection = TypeDescriptor.GetProperties(Me, True)
        Return FilterProperties(pdc)
    End Function

    Public Function GetPropertyOwner(ByVal pd As System.ComponentModel.PropertyDescriptor) As Object Implements System.ComponentModel.ICustomTypeDescriptor.GetPropertyOwner
        ' Every descriptor, including the filtered ones, is evaluated against this control.
        Return Me
    End Function

    ''' <summary>
    ''' FindForm is walked on every access. The result is Nothing when the control is not on a form
    ''' or the form is not a WidgetDialog.
    ''' </summary>
    Private ReadOnly Property ImmediateParentForm() As WidgetDialog
        Get
            Return TryCast(Me.FindForm(), WidgetDialog)
        End Get
    End Property

    Public Property Maximizable() As Boolean Implements WidgetControl.IDialogAttributes.Maximizable
        Get
            ' Return Nothing in a Boolean getter yields False. The same applies to the other
            ' host-backed getters: 0 for Integer, and Nothing for arrays.
            If ImmediateParentForm Is Nothing Then Return Nothing
            Return ImmediateParentForm.Maximizable
        End Get
        Set(ByVal value As Boolean)
            ' Without a host, the setter discards the value rather than storing it locally.
            If ImmediateParentForm IsNot Nothing Then
                ImmediateParentForm.Maximizable = value
            End If
        End Set
    End Property

    Public Property Minimizable() As Boolean Implements WidgetControl.IDialogAttributes.Minimizable
        Get
            If ImmediateParentForm Is Nothing Then Return Nothing
            Return ImmediateParentForm.Minimizable
        End Get
        Set(ByVal value As Boolean)
            If ImmediateParentForm IsNot Nothing Then
                ImmediateParentForm.Minimizable = value
            End If
        End Set
    End Property

    Public Property Movable() As Boolean Implements WidgetControl.IDialogAttributes.Movable
        Get
            If ImmediateParentForm Is Nothing Then Return Nothing
            Return ImmediateParentForm.Movable
        End Get
        Set(ByVal value As Boolean)
            If ImmediateParentForm IsNot Nothing Then
                ImmediateParentForm.Movable = value
            End If
        End Set
    End Property

    Public Property Resizable() As Boolean Implements WidgetControl.IDialogAttributes.Resizable
        Get
            If ImmediateParentForm Is Nothing Then Return Nothing
            Return ImmediateParentForm.Resizable
        End Get
        Set(ByVal value As Boolean)
            If ImmediateParentForm IsNot Nothing Then
                ImmediateParentForm.Resizable = value
            End If
        End Set
    End Property

    Public Property SystemMenu() As String() Implements WidgetControl.IDialogAttributes.SystemMenu
        Get
            If ImmediateParentForm Is Nothing Then Return Nothing
            Return ImmediateParentForm.SystemMenu
        End Get
        Set(ByVal value As String())
            If ImmediateParentForm IsNot Nothing Then
                ImmediateParentForm.SystemMenu = value
            End If
        End Set
    End Property

    Public Property S_SYS_MENU() As String Implements WidgetControl.IDialogAttributes.S_SYS_MENU
        Get
            ' Single-string view of the system menu, giving its first entry, or an empty string
            ' when there is none.
            If SystemMenu Is Nothing OrElse SystemMenu.Length = 0 Then Return String.Empty
            Return SystemMenu(0)
        End Get
        Set(ByVal value As String)
            ' Setting replaces the whole menu with a one-element array, so any other entries are
            ' lost.
            Dim sa As New List(Of String)
            sa.Add(value)
            SystemMenu = sa.ToArray
        End Set
    End Property

    ''' <summary>
    ''' Array view of the same menu. It shares the host-backed storage with SystemMenu and
    ''' S_SYS_MENU.
    ''' </summary>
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
            If ImmediateParentForm Is Nothing Then Return Nothing
            Return ImmediateParentForm.SystemMenuCount
        End Get
    End Property

    Public ReadOnly Property SystemMenuEvent() As Integer Implements WidgetControl.IDialogAttributes.SystemMenuEvent
        Get
            If ImmediateParentForm Is Nothing Then Return Nothing
            Return ImmediateParentForm.SystemMenuEvent
        End Get
    End Property

    Public Property Title() As String Implements WidgetControl.IDialogAttributes.Title
        Get
            ' Without a host, Title returns an empty string.
            If ImmediateParentForm Is Nothing Then Return String.Empty
            Return ImmediateParentForm.Title
        End Get
        Set(ByVal value As String)
            If ImmediateParentForm IsNot Nothing Then
                ImmediateParentForm.Title = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Generic name-based access. Reads always go through WidgetSharedLibrary, while writes treat
    ''' "FONT" specially.
    ''' </summary>
    Public Property Attribute(ByVal name As String) As Object Implements WidgetControl.IDialog.Attribute
        Get
            Return WidgetControl.WidgetSharedLibrary.Attribute(Me, name)
        End Get
        Set(ByVal value As Object)
            ' The name is compared after ToUpper, so "font" and "Font" also reach SetFont and its
            ' layout-preserving steps.
            If name.ToUpper = "FONT" Then
                SetFont(value)
            Else
                WidgetControl.WidgetSharedLibrary.Attribute(Me, name) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Applies a font to this control and its host. The image size, label padding and child
    ''' positions are captured before the change and put back afterwards, so the font change cannot
    ''' leave them moved or resized. The host then recomputes its button area through AdjustBPSize.
    ''' </summary>
    Private Sub SetFont(ByVal value As Font)
        Dim isz As Size = m_ImageBox.Image.Size
        Dim pad As Padding = m_Label.Padding
        Dim labelLocation As Point = m_Label.Location
        Dim listLocation As Point = m_ListBox.Location

        MyBase.Font = value
        ' The host form gets the font as well, so its own controls match the dialog's.
        ImmediateParentForm.Font = value

        m_ImageBox.Size = isz
        m_Label.Padding = pad
        m_Label.Location = labelLocation
        m_ListBox.Location = listLocation
        ImmediateParentForm.AdjustBPSize()
    End Sub

    Public ReadOnly Property AttributeType(ByVal name As String) As System.Type Implements WidgetControl.IDialog.AttributeType
        Get
            Return WidgetControl.WidgetSharedLibrary.AttributeType(Me, name)
        End Get
    End Property

    Public ReadOnly Property HasAttribute(ByVal name As String) As Boolean Implements WidgetControl.IDialog.HasAttribute
        Get
            Return WidgetControl.WidgetSharedLibrary.HasAttribute(Me, name)
        End Get
    End Property

    Public Shared ReadOnly Property WidgetName() As String
        Get
            ' Shared name under which this dialog kind is identified; it is independent of any
            ' instance.
            Return "LIST"
        End Get
    End Property

    Public Property DefaultButton() As Integer Implements WidgetControl.IDialog.DefaultButton
        Get
            If ImmediateParentForm Is Nothing Then Return Nothing
            Return ImmediateParentForm.DefaultButton
        End Get
        Set(ByVal value As Integer)
            If ImmediateParentForm IsNot Nothing Then
                ImmediateParentForm.DefaultButton = value
            End If
        End Set
    End Property

    Public Property DialogButtons() As String() Implements WidgetControl.IDialog.DialogButtons
        Get
            If ImmediateParentForm Is Nothing Then Return Nothing
            Return ImmediateParentForm.DialogButtons
        End Get
        Set(ByVal value As String())
            If ImmediateParentForm IsNot Nothing Then
                ImmediateParentForm.DialogButtons = value
            End If
        End Set
    End Property

    Public ReadOnly Property DefaultButtons() As String() Implements WidgetControl.IDialog.DefaultButtons
        Get
            ' A fresh array is built on each read, so callers can modify it without affecting
            ' later reads.
            Return {"OK", "Cancel"}
        End Get
    End Property

    ''' <summary>
    ''' Set only by the Rows setter and never cleared here. It tells FixedSizeAdjust to treat the
    ''' list's current height as a maximum.
    ''' </summary>
    Private m_RowsSet As Boolean
    ''' <summary>
    ''' Must run once the host form exists, because ImmediateParentForm is dereferenced directly
    ''' here. The host's AutoSize flag selects the pass, and the Width and Height setters turn that
    ''' flag off.
    ''' </summary>
    Public Sub FinalizeLayout() Implements IDialog.FinalizeLayout
        SuspendLayout()
        If ImmediateParentForm.AutoSize Then
            AutoSizeAdjust()
        Else
            FixedSizeAdjust()
        End If
        ResumeLayout()
        ' ResumeLayout only re-enables layout, so PerformLayout forces a pass over the positions
        ' just assigned.
        PerformLayout()
    End Sub


    Public Property Background() As System.Drawing.Color Implements WidgetControl.IDialog.Background
        Get
            Return m_ListBox.Background
        End Get
        Set(ByVal value As System.Drawing.Color)
            ' The colour goes to the list and to the host's background, so the dialog surface
            ' matches the list. The getter reads only the list.
            m_ListBox.Background = value
            ImmediateParentForm.BackColor = value
        End Set
    End Property

    Public Property Border() As Boolean Implements WidgetControl.IDialog.Border
        Get
            Return m_ListBox.Border
        End Get
        Set(ByVal value As Boolean)
            m_ListBox.Border = value
        End Set
    End Property

    Public Property Columns() As Integer Implements WidgetControl.IDialog.Columns
        Get
            Return m_ListBox.Columns
        End Get
        Set(ByVal value As Integer)
            m_ListBox.Columns = value
        End Set
    End Property

    Public Property Closeable() As Boolean Implements WidgetControl.IDialog.Closeable
        Get
            Return ImmediateParentForm.Closeable
        End Get
        Set(ByVal value As Boolean)
            ImmediateParentForm.Closeable = value
        End Set
    End Property

    Public ReadOnly Property ItemCount() As Integer
        Get
            Return m_ListBox.ItemCount
        End Get
    End Property

    Public Property Items() As String()
        Get
            Return m_ListBox.Items
        End Get
        Set(ByVal value As String())
            m_ListBox.Items = value
        End Set
    End Property

    ''' <summary>
    ''' TopLeft alignment reads as Left, and any other alignment reads as Center.
    ''' </summary>
    Public Property Justification() As WidgetControl.DialogJustification Implements WidgetControl.IDialog.Justification
        Get
            If m_Label.TextAlign = ContentAlignment.TopLeft Then
                Return DialogJustification.Left
            End If
            Return DialogJustification.Center
        End Get
        Set(ByVal value As WidgetControl.DialogJustification)
            ' Values other than Center and Left leave the alignment unchanged.
            Select Case value
                Case DialogJustification.Center
                    m_Label.TextAlign = ContentAlignment.TopCenter
                Case DialogJustification.Left
                    m_Label.TextAlign = ContentAlignment.TopLeft
            End Select
        End Set
    End Property

    Public Property MultiSelect() As Boolean
        Get
            Return m_ListBox.MultiSelect
        End Get
        Set(ByVal value As Boolean)
            m_ListBox.MultiSelect = value
        End Set
    End Property

    Public Property Pen() As System.Drawing.Color Implements WidgetControl.IDialog.Pen
        Get
            Return m_ListBox.Pen
        End Get
        Set(ByVal value As System.Drawing.Color)
            ' The prompt text and the list share one pen colour. Reading Pen reports only the
            ' list's value.
            m_Label.ForeColor = value
            m_ListBox.Pen = value
        End Set
    End Property

    Public Property Rows() As Integer Implements WidgetControl.IDialog.Rows
        Get
            Return m_ListBox.Rows
        End Get
        Set(ByVal value As Integer)
            m_ListBox.Rows = value
            ' Marks rows as explicitly set so the fixed-size layout honours the list height they
            ' produce.
            m_RowsSet = True
        End Set
    End Property

    Public Property Selection() As WidgetControl.IntegerOrIntegerArray
        Get
            Return m_ListBox.Selection
        End Get
        Set(ByVal value As WidgetControl.IntegerOrIntegerArray)
            m_ListBox.Selection = value
        End Set
    End Property

    ''' <summary>
    ''' Single-index view of Selection. It is valid only when MultiSelect is off; otherwise it
    ''' reports NValueRequired and returns 0.
    ''' </summary>
    Public Property SELECTEDITEM() As Integer
        Get
            Dim o As IntegerOrIntegerArray = Selection
            If MultiSelect = False Then
                Return o.n
            End If
            WidgetControl.Report_Error(Errors.NValueRequired)
            Return 0
        End Get
        Set(ByVal value As Integer)
            ' The wrapper's t field records which member holds the value, Integer here and
            ' Integer() in SELECTEDITEMS.
            Selection = New IntegerOrIntegerArray With {.n = value, .t = GetType(Integer)}
        End Set
    End Property

    ''' <summary>
    ''' Array view of Selection for multi-select lists. In single-select mode it reports
    ''' NValueRequired and returns an empty array.
    ''' </summary>
    Public Property SELECTEDITEMS() As Integer()
        Get
            Dim o As IntegerOrIntegerArray = Selection
            Dim sia As New List(Of Integer)
            If MultiSelect Then
                For Each n In o.a
                    sia.Add(n)
                Next
            Else
                WidgetControl.Report_Error(Errors.NValueRequired)
            End If
            Return sia.ToArray
        End Get
        Set(ByVal value As Integer())
            Selection = New IntegerOrIntegerArray With {.a = value, .t = GetType(Integer())}
        End Set
    End Property

    Public Property Sensitive() As Boolean
        Get
            Return m_ListBox.Sensitive
        End Get
        Set(ByVal value As Boolean)
            m_ListBox.Sensitive = value
        End Set
    End Property

    Public Property TopItem() As Integer
        Get
            Return m_ListBox.TopItem
        End Get
        Set(ByVal value As Integer)
            m_ListBox.TopItem = value
        End Set
    End Property

    ''' <summary>
    ''' Width and height refer to the host form when one exists and to this control otherwise.
    ''' </summary>
    Public Property Width() As Integer Implements WidgetControl.IDialog.Width
        Get
            If ImmediateParentForm IsNot Nothing Then
                Return ImmediateParentForm.Width
            Else
                Return MyBase.Width
            End If
        End Get
        Set(ByVal value As Integer)
            If ImmediateParentForm IsNot Nothing Then
                ' Turning AutoSize off first stops a later FinalizeLayout from re-inflating the
                ' host and overriding the explicit size, because it then takes the fixed-size
                ' path.
                ImmediateParentForm.AutoSize = False
                ImmediateParentForm.Width = value
            Else
                ParentForm.Width = value
            End If
        End Set
    End Property

    Public Property Height() As Integer Implements WidgetControl.IDialog.Height
        Get
            If ImmediateParentForm IsNot Nothing Then
                Return ImmediateParentForm.Height
            Else
                Return MyBase.Height
            End If
        End Get
        Set(ByVal value As Integer)
            If ImmediateParentForm IsNot Nothing Then
                ImmediateParentForm.AutoSize = False
                ImmediateParentForm.Height = value
            Else
                ParentForm.Height = value
            End If

        End Set
    End Property

    Public Property X() As Integer Implements WidgetControl.IDialog.X
        Get
            Return ImmediateParentForm.Location.X
        End Get
        Set(ByVal value As Integer)
            ' Manual start position makes the form honour the assigned Location. The Y coordinate
            ' is kept while X changes, and the Y setter below keeps X in the same way.
            ImmediateParentForm.StartPosition = FormStartPosition.Manual
            ImmediateParentForm.Location = New Point(value, ImmediateParentForm.Location.Y)
        End Set
    End Property

    Public Property Y() As Integer Implements WidgetControl.IDialog.Y
        Get
            Return ImmediateParentForm.Location.Y
        End Get
        Set(ByVal value As Integer)
            ImmediateParentForm.StartPosition = FormStartPosition.Manual
            ImmediateParentForm.Location = New Point(ImmediateParentForm.Location.X, value)
        End Set
    End Property

    Public Property PromptString() As String Implements WidgetControl.IDialog.PromptString
        Get
            Return m_Label.Text
        End Get
        Set(ByVal value As String)
            m_Label.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Always reads as False, and assignments are discarded.
    ''' </summary>
    Public Property RestoreScreen() As Boolean
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property
End Class
