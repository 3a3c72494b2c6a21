' Hosts a prompt label, an image box and a combo box inside a WidgetDialog form, passing
' dialog-level attributes (title, system menu, buttons, size, position, background) to that form
' and list-level attributes to the inner combo. The host form is found again on each access
' through ImmediateParentForm, so most members need the control to already sit on a WidgetDialog.
' Layout runs in FinalizeLayout, which picks AutoSizeAdjust or FixedSizeAdjust from the form's
' AutoSize flag. Both reset the label and combo to the anchors captured in the constructor, resize
' the form, then stack the combo under the label and center them. The ICustomTypeDescriptor
' members report only the properties named in VisibleProperties.
Imports WidgetControl

Public Class DCombo 
    Implements System.ComponentModel.ICustomTypeDescriptor
    Implements WidgetControl.IDialog
    Implements WidgetControl.IDialogAttributes

    ''' <summary>
    ''' Designer positions of the label and combo, captured once after InitializeComponent; each
    ''' layout pass starts from these so repeated FinalizeLayout calls do not pile up earlier
    ''' shifts.
    ''' </summary>
    Private m_LabelAnchor As Drawing.Point
    Private m_ComboBoxAnchor As Drawing.Point

    ''' <summary>
    ''' Font handle shared by the FONTS getter and setter through the WidgetManagement calls; it
    ''' starts as IntPtr.Zero until a font spec is assigned.
    ''' </summary>
    Private m_hFont As IntPtr = IntPtr.Zero

    ''' <summary>
    ''' Whitelist applied by FilterProperties, matched case-sensitively against descriptor names;
    ''' public members not listed here, such as FONTS, Justification, PromptString and Focus, are
    ''' hidden from GetProperties.
    ''' </summary>
    Private VisibleProperties As String() = {"Background", "Border", "Closeable", "Columns", _
                                 "DropDownButton", "Editable", "FontSize", "Height", _
                                 "HelpFile", "HelpTopic", "InsideHeight", "InsideWidth", _
                                 "ItemCount", "Items", "ListBackground", "ListPen", _
                                 "Maximizable", "Minimizable", "Movable", "Pen", _
                                 "Resizable", "Rows", "Scrollbar", "Selection", "Sensitive", _
                                 "ShowList", "StackingOrder", "SystemMenu", "SystemMenuCount", _
                                 "SystemMenuEvent", "TabStop", "Text", "Title", "UserData", _
                                 "Version", "Width", "X", "Y", "Location", "Size"}

    Private m_ColumsSet As Boolean
    Private m_listBackground As System.Drawing.Color = MyBase.BackColor
    Private m_listPen As System.Drawing.Color = MyBase.ForeColor
    Private m_scrollbar As Boolean = True

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Read after InitializeComponent so the anchors hold the designer locations and not the
        ' default origin.
        m_LabelAnchor = Me.m_Label.Location
        m_ComboBoxAnchor = Me.m_ComboBox.Location
        MyClass.m_ComboBox.BackColor = SystemColors.Window
        MyClass.m_ComboBox.ListBackground = SystemColors.Window
        MyClass.m_ComboBox.Background = SystemColors.Window
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub DCombo_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Focus is not set directly in Load; the timer defers Select until the message loop runs
        ' after Load.
        SetFocusTimer.Start()
    End Sub

    Private Sub SetFocusTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SetFocusTimer.Tick
        ' Stopping the timer after the first tick means the combo is selected once and not on
        ' every interval.
        m_ComboBox.Select()
        SetFocusTimer.Stop()
    End Sub

    ''' <summary>
    ''' Moves the label so it is centered in this control, plus a 6 pixel offset. Example: control
    ''' width 300 and label width 100 give 150 - 50 + 6 = 106. The label is only moved rightward, so
    ''' a label wider than the control (for example 400 gives -44) stays where it is. CInt rounds
    ''' halves to even, so a width of 301 halves to 150.
    ''' </summary>
    Private Sub CenterPrompt()
        Dim left, offset, halfLabelWidth, halfWidth As Integer

        With Me.m_Label.Bounds
            halfLabelWidth = CInt(.Size.Width / 2)
        End With
        With Me.Bounds
            halfWidth = CInt(.Size.Width / 2)
        End With
        left = halfWidth - halfLabelWidth
        offset = 6

        left = left + offset
        ' Comparing against the current X keeps the label from being pulled left of where
        ' LeftJustPrompt or the anchor put it.
        If left > Me.m_Label.Bounds.X Then
            Me.m_Label.Location = _
                New Drawing.Point(left, Me.m_Label.Bounds.Y)
        End If

    End Sub

    ''' <summary>
    ''' Places the combo directly under the label and centers it horizontally in the form's client
    ''' area, assuming this control starts at the client's left edge. Example: client width 400,
    ''' control 300, combo 200 gives X = (150 - 100) + (400 - 300) / 2 = 100. This needs a
    ''' WidgetDialog host, because ImmediateParentForm is read without a Nothing check.
    ''' </summary>
    Private Sub CenterWidget()
        Dim clientOffset, halfWidth, halfComboWidth As Integer
        Dim X, Y As Integer

        With Me.Bounds
            halfWidth = CInt(.Size.Width / 2)
        End With
        With Me.m_Label.Bounds
            Y = .Bottom
        End With
        With Me.m_ComboBox.Bounds
            halfComboWidth = CInt(.Size.Width / 2)
        End With
        X = halfWidth - halfComboWidth
        clientOffset = CInt((ImmediateParentForm.ClientRectangle.Width - Me.Bounds.Width) / 2)
        X = X + clientOffset
        Me.m_ComboBox.Location = New Drawing.Point(X, Y)
    End Sub

    Private Sub LeftJustPrompt()
        ' Restores only the anchored X and keeps the vertical position chosen by the caller.
        Me.m_Label.Location = New Drawing.Point(Me.m_LabelAnchor.X, Me.m_Label.Location.Y)
    End Sub

    'Sets the size of the widget according to the width of the label and string
    Private Sub AutoSizeAdjust()
        ' Computes the size the form should have and then re-centers the label and combo in it.
        ' Height is the prompt's top plus prompt and combo heights plus 10. If the combo top sits
        ' within 4 pixels of the image bottom, twice that overlap is added. Width is the wider of
        ' prompt and combo plus two 36 pixel margins.
        Dim vShift As Integer

        'Assign the inital location to the controls
        Me.m_Label.Location = m_LabelAnchor
        Me.m_ComboBox.Location = m_ComboBoxAnchor

        'Resize the parent form based on the widget's components
        'Assume the button spacing bewtween lines
        With Me.ImmediateParentForm.Bounds
            Dim pf As Drawing.Rectangle = ImmediateParentForm.Bounds

            With Me.Bounds
                Dim bimg As Drawing.Rectangle = Me.m_ImageBox.Bounds
                Dim bPrompt As Drawing.Rectangle = Me.m_Label.Bounds
                Dim bCombo As Drawing.Rectangle = Me.m_ComboBox.Bounds
                Dim cSpacing As Integer = 36
                Dim vShift1 As Integer
                Dim yShift As Integer
                Dim BPHeight As Integer = 0
                Dim BPxWidth As Integer = 0

                'Margin the bottom of the prompt to TOP of combo
                'Same spacing
                'Margin the bottom of the combo to the parent bottom
                BPHeight += bPrompt.Y
                BPHeight += bPrompt.Height
                BPHeight += bCombo.Height
                BPHeight += 10


                ' Example: image bottom 60 and combo top 55 give yShift = 60 - 55 + 4 = 9, adding
                ' 18 to the height so the gap appears above and below.
                If bCombo.Top < (bimg.Bottom + 4) Then
                    yShift = (bimg.Bottom - bCombo.Top + 4)
                    BPHeight += yShift * 2
                End If

                'Make the width the greater of the prompt or the edit
                'with the spacing margins ...
                BPxWidth += Math.Max(bPrompt.Width, bCombo.Width)
                BPxWidth += cSpacing * 2

                ' The height delta is measured against this control's height but the width delta
                ' against the whole form's width. Either delta is negative when the wanted size is
                ' smaller. Example: prompt 200 and combo 150 wide give 272, so a 300 pixel form
                ' gets -28.
                vShift = BPHeight - Bounds.Height
                vShift1 = BPxWidth - pf.Width

                ' Inflating happens before centering, so the centering below reads Me.Bounds after
                ' the form has been resized.
                Me.ImmediateParentForm.AutoSizeInflate(vShift1, vShift)

                'Center all the objects
                pf = ImmediateParentForm.Bounds
                With Me.Bounds
                    Dim compHeight As Integer
                    Dim parentHeight As Integer = .Height
                    Dim yCenter As Integer

                    compHeight = bPrompt.Height + bCombo.Height
                    ' Centers the label-plus-combo block vertically. Example: height 150 and a 51
                    ' pixel block give 75 - 25.5 = 49.5, which CInt rounds to 50.
                    yCenter = CInt((parentHeight / 2) - (compHeight / 2))

                    Me.m_Label.Location = New Drawing.Point(bPrompt.X, yCenter)
                    ' The label bounds are read again so the combo is placed at the label's new
                    ' bottom and not its anchored one.
                    bPrompt = Me.m_Label.Bounds

                    Me.m_ComboBox.Location = New Drawing.Point(bCombo.X, bPrompt.Bottom)
                    bCombo = Me.m_ComboBox.Bounds

                    If Me.Justification = DialogJustification.Centered Then
                        Me.CenterPrompt()
                    Else : Me.LeftJustPrompt()
                    End If

                    ' CenterWidget recomputes both combo coordinates from the label's final
                    ' bounds, so it must run after the prompt has been justified.
                    Me.CenterWidget()
                End With
            End With
        End With
    End Sub

    'The widget has been set to fixed size in the designer
    Private Sub FixedSizeAdjust()
        ' Fits the combo into a form whose size is already fixed. The form is widened only when
        ' the prompt or combo sticks out past this control's right edge. The combo gets this
        ' control's width minus 20, and the height left after the prompt and any image clearance.
        ' The pair is then centered vertically and pushed below the image if needed.
        Dim vShift As Integer

        'Initially assign the anchors
        Me.m_Label.Location = m_LabelAnchor
        Me.m_ComboBox.Location = m_ComboBoxAnchor

        'Get the label boundaries
        'Set the edit to a fixed size -- if shift ht up put a scroll bar
        'on the side. Determine the text line spacing (upper margin)
        'and the line spacing at the bottom
        With Me.ImmediateParentForm.Bounds
            Dim pf As Drawing.Rectangle = ImmediateParentForm.Bounds
            Dim cb As Drawing.Rectangle = Me.Bounds

            Dim bPrompt As Drawing.Rectangle = Me.m_Label.Bounds
            Dim bCombo As Drawing.Rectangle = Me.m_ComboBox.Bounds
            Dim bImage As Drawing.Rectangle = Me.m_ImageBox.Bounds
            Dim vShift1 As Integer

            'Adjust the label width to the parent width
            If bPrompt.Right > cb.Right Then
                vShift = bPrompt.Right - cb.Right
                ImmediateParentForm().AutoSizeInflate(vShift, 0)
                pf = ImmediateParentForm.Bounds
                cb = Me.Bounds
            End If

            'Now set the height of the control
            vShift = cb.Height
            ' Example: control height 200, prompt top 20 and prompt height 30 leave 150 for the
            ' combo.
            vShift -= bPrompt.Y 'margin at the top

            vShift -= bPrompt.Height 'prompt conforms to image

            'Margin between lower line of prompt to 
            'top of the combo if the prompt is smaller than the image
            If bPrompt.Bottom < (bImage.Bottom + 5) Then
                ' Continuing the example: image bottom 70 and prompt bottom 50 give (75 - 50) * 2
                ' = 50, leaving the combo 100 pixels tall.
                vShift1 = ((bImage.Bottom + 5) - bPrompt.Bottom) * 2
                vShift -= vShift1
            End If


            'Adjust the combo width to the parent width
            If bCombo.Right > cb.Right Then
                vShift1 = bCombo.Right - cb.Right
                ImmediateParentForm.AutoSizeInflate(vShift1, 0)
                pf = Me.ImmediateParentForm.Bounds
                cb = Me.Bounds
            End If

            'Set the width of the combo control
            vShift1 = cb.Width
            vShift1 -= 20 'margins
            ' The combo is sized to the control width minus 20 by the height left over above, so a
            ' very tall prompt or image can leave little or negative height.
            Me.m_ComboBox.Size = New Drawing.Size(vShift1, vShift)

            'Center all the objects
            bCombo = Me.m_ComboBox.Bounds
            Dim compHeight As Integer = bPrompt.Height + bCombo.Height
            Dim parentHeight As Integer = cb.Height
            Dim yCenter As Integer

            yCenter = CInt((parentHeight / 2) - (compHeight / 2))
            'This is a catch-all for when a non-fixed height is passed in
            'for the combo widget -- there may be overlap on the image
            If (yCenter + bPrompt.Height) < (bImage.Bottom + 5) Then
                yCenter += (bImage.Bottom + 5) - (yCenter + bPrompt.Height)
            End If
            ' The 160 pixel minimum is applied after yCenter was computed from cb, the height
            ' before this clamp.
            If Me.Height < 160 Then
                Me.Height = 160
            End If

            'assign location
            Me.m_Label.Location = New Drawing.Point(bPrompt.X, yCenter)
            bPrompt = Me.m_Label.Bounds

            Me.m_ComboBox.Location = New Drawing.Point(bCombo.X, bPrompt.Bottom)
            bCombo = Me.m_ComboBox.Bounds

            If Me.Justification = DialogJustification.Centered Then
                Me.CenterPrompt()
            Else : Me.LeftJustPrompt()
            End If

            Me.CenterWidget()
        End With
    End Sub

    Public Property FONTS() As String
        Get
            ' FONTS round-trips a font spec string through WidgetManagement; setting it builds a
            ' font from the spec and routes it through SetFont, which also resizes the host.
            Return WidgetManagement.WidgetGetFontSpec(Me.m_hFont)
        End Get
        Set(ByVal value As String)
            SetFont(WidgetManagement.WidgetCreateFont(value, Me.m_hFont))
        End Set
    End Property

    Public Property FontSize() As String
        Get
            ' FontSize is a plain alias of FONTS and is the name listed in VisibleProperties.
            FontSize = FONTS
        End Get
        Set(ByVal Value As String)
            FONTS = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds a new collection holding only descriptors whose names are in VisibleProperties, in
    ''' the order they appear in pdc. The input collection is left unchanged, and whitelist names
    ''' with no matching descriptor are ignored.
    ''' </summary>
    Private Function FilterProperties(ByVal pdc As System.ComponentModel.PropertyDescriptorCollection) As System.ComponentModel.PropertyDescriptorCollection
        Dim ReturnValue As System.ComponentModel.PropertyDescriptorCollection
        Dim visibleNames As New System.Collections.Generic.List(Of System.String)
        For Each aString As String In Me.VisibleProperties
            visibleNames.Add(aString)
        Next
        ReturnValue = New System.ComponentModel.PropertyDescriptorCollection(New System.ComponentModel.PropertyDescriptor() {})
        For Each pd As System.ComponentModel.PropertyDescriptor In pdc
            If visibleNames.Contains(pd.Name) Then
                ReturnValue.Add(pd)
            End If
        Next
        Return ReturnValue
    End Function

    Public Function GetAttributes() As System.ComponentModel.AttributeCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetAttributes
        ' Each TypeDescriptor call here passes noCustomTypeDesc = True so the descriptor system
        ' reads the type's own metadata instead of calling back into this ICustomTypeDescriptor
        ' implementation, which would recurse.
        Return System.ComponentModel.TypeDescriptor.GetAttributes(Me, True)
    End Function

    Public Function GetClassName() As String Implements System.ComponentModel.ICustomTypeDescriptor.GetClassName
        Return System.ComponentModel.TypeDescriptor.GetClassName(Me, True)
    End Function

    Public Function GetComponentName() As String Implements System.ComponentModel.ICustomTypeDescriptor.GetComponentName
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

    Public Overloads Function GetEvents(ByVal attributes() As System.Attribute) As System.ComponentModel.EventDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetEvents
        Return System.ComponentModel.TypeDescriptor.GetEvents(Me, attributes, True)
    End Function

    Public Overloads Function GetEvents() As System.ComponentModel.EventDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetEvents
        Return System.ComponentModel.TypeDescriptor.GetEvents(Me, True)
    End Function

    Public Overloads Function GetProperties(ByVal attributes() As System.Attribute) As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
        ' Both GetProperties overloads run through FilterProperties, so property grids and any
        ' other TypeDescriptor consumer see only the whitelisted names.
        Return FilterProperties(System.ComponentModel.TypeDescriptor.GetProperties(Me, attributes, True))
    End Function

    Public Overloads Function GetProperties() As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
        Return FilterProperties(System.ComponentModel.TypeDescriptor.GetProperties(Me, True))
    End Function

    Public Function GetPropertyOwner(ByVal pd As System.ComponentModel.PropertyDescriptor) As Object Implements System.ComponentModel.ICustomTypeDescriptor.GetPropertyOwner
        ' All filtered descriptors are this control's own properties, so this control is the owner
        ' to read and write them against.
        Return Me
    End Function

    Private ReadOnly Property ImmediateParentForm() As WidgetControl.WidgetDialog
        Get
            ' Evaluated on every access; Nothing when the control is not on a form yet or when its
            ' form is not a WidgetDialog.
            Return TryCast(Me.FindForm, WidgetControl.WidgetDialog)
        End Get
    End Property

    Public Property Maximizable() As Boolean Implements WidgetControl.IDialogAttributes.Maximizable
        Get
            ' The dialog attributes that follow use the same guard: read from the host when there
            ' is one, otherwise return a neutral default and ignore writes.
            If Not ImmediateParentForm Is Nothing Then
                Return ImmediateParentForm.Maximizable
            End If
            Return False

        End Get
        Set(ByVal value As Boolean)
            If Not ImmediateParentForm Is Nothing Then
                ImmediateParentForm.Maximizable = value
            End If
        End Set

    End Property

    Public Property Minimizable() As Boolean Implements WidgetControl.IDialogAttributes.Minimizable
        Get
            If Not ImmediateParentForm Is Nothing Then
                Return ImmediateParentForm.Minimizable
            End If
            Return False

        End Get
        Set(ByVal Value As Boolean)
            If Not ImmediateParentForm Is Nothing Then
                ImmediateParentForm.Minimizable = Value
            End If

        End Set

    End Property

    Public Property Movable() As Boolean Implements WidgetControl.IDialogAttributes.Movable
        Get
            If Not ImmediateParentForm Is Nothing Then
                Return ImmediateParentForm.Movable
            End If
            Return False

        End Get
        Set(ByVal Value As Boolean)
            If Not ImmediateParentForm Is Nothing Then
                ImmediateParentForm.Movable = Value
            End If

        End Set

    End Property

    Public Property Resizable() As Boolean Implements WidgetControl.IDialogAttributes.Resizable
        Get
            If Not ImmediateParentForm Is Nothing Then
                Return ImmediateParentForm.Resizable
            End If
            ' The integer 0 is converted to False for the Boolean result.
            Return 0

        End Get
        Set(ByVal Value As Boolean)
            If Not ImmediateParentForm Is Nothing Then
                ImmediateParentForm.Resizable = Value
            End If

        End Set

    End Property

    Public Property SystemMenu() As String() Implements WidgetControl.IDialogAttributes.SystemMenu
        Get
            If Not ImmediateParentForm Is Nothing Then
                Return ImmediateParentForm.SystemMenu
            End If
            Return Nothing

        End Get
        Set(ByVal Value As String())
            If Not ImmediateParentForm Is Nothing Then
                ImmediateParentForm.SystemMenu = Value
            End If

        End Set

    End Property
    Public Property S_SYS_MENU() As String Implements WidgetControl.IDialogAttributes.S_SYS_MENU
        Get
            ' Reads the first system menu entry, or an empty string when the menu is Nothing or
            ' empty.
            If Me.SystemMenu Is Nothing OrElse Me.SystemMenu.Length = 0 Then Return String.Empty
            Return Me.SystemMenu(0)
        End Get
        Set(ByVal Value As String)
            ' Replaces the whole menu with a one-element array. Example: a menu of {"A", "B"} set
            ' to "C" becomes {"C"}.
            Dim al As New List(Of String)
            al.Add(Value)
            Me.SystemMenu = al.ToArray
        End Set

    End Property
    Public Property A_SYS_MENU() As String() Implements WidgetControl.IDialogAttributes.A_SYS_MENU
        Get
            Return Me.SystemMenu
        End Get
        Set(ByVal Value As String())
            Me.SystemMenu = Value
        End Set

    End Property

    Public ReadOnly Property SystemMenuCount() As Integer Implements WidgetControl.IDialogAttributes.SystemMenuCount
        Get
            If Not ImmediateParentForm Is Nothing Then
                Return ImmediateParentForm.SystemMenuCount
            End If
            Return 0

        End Get
    End Property
    Public ReadOnly Property SystemMenuEvent() As Integer Implements WidgetControl.IDialogAttributes.SystemMenuEvent
        Get
            If Not ImmediateParentForm Is Nothing Then
                Return ImmediateParentForm.SystemMenuEvent
            End If
            Return 0

        End Get
    End Property
    Public Property Title() As String Implements WidgetControl.IDialogAttributes.Title
        Get
            If Not ImmediateParentForm Is Nothing Then
                Return ImmediateParentForm.Title
            End If
            Return String.Empty

        End Get
        Set(ByVal Value As String)
            If Not ImmediateParentForm Is Nothing Then
                ImmediateParentForm.Title = Value
            End If

        End Set

    End Property
    Public Property Attribute(ByVal name As String) As Object Implements WidgetControl.IDialogAttributes.Attribute
        Get
            Return WidgetControl.WidgetSharedLibrary.Attribute( _
                Me, name)
        End Get
        Set(ByVal value As Object)
            ' Layout is suspended on FindForm, not ImmediateParentForm, so this also works on a
            ' form that is not a WidgetDialog.
            Me.FindForm.SuspendLayout()
            ' The FONT name is matched case-insensitively and handled here because a font change
            ' also has to resize the host. A value that is not a Font makes CType throw
            ' InvalidCastException.
            If name.ToUpper = "FONT" Then
                SetFont(CType(value, System.Drawing.Font))
            Else
                WidgetControl.WidgetSharedLibrary.Attribute( _
                       Me, name) = value
            End If
            Me.FindForm.ResumeLayout()
        End Set
    End Property

    ''' <summary>
    ''' Applies a font to this control and its host while keeping the image box and label padding
    ''' unaffected by the font change. The host is then asked to recompute through AdjustBPSize. It
    ''' needs an image in m_ImageBox and a WidgetDialog host.
    ''' </summary>
    Private Sub SetFont(ByVal value As System.Drawing.Font)
        Dim img As System.Drawing.Size
        Dim pad As System.Windows.Forms.Padding

        ' Captured before the font is set and restored after, so the image box ends up exactly the
        ' size of its image and the label keeps its padding.
        img = Me.m_ImageBox.Image.Size
        pad = Me.m_Label.Padding
        Me.Font = value
        Me.ImmediateParentForm.Font = value
        Me.m_ImageBox.Size = img
        Me.m_Label.Padding = pad
        Me.ImmediateParentForm.AdjustBPSize()

    End Sub

    Public ReadOnly Property AttributeType(ByVal name As String) As System.Type Implements WidgetControl.IDialogAttributes.AttributeType
        Get
            Return WidgetControl.WidgetSharedLibrary. _
                AttributeType(Me, name)
        End Get
    End Property

    Public ReadOnly Property HasAttribute(ByVal name As String) As Boolean Implements WidgetControl.IDialogAttributes.HasAttribute
        Get
            Return WidgetControl.WidgetSharedLibrary. _
                HasAttribute(Me, name)
        End Get
    End Property

    Public Overloads Shared ReadOnly Property WidgetName() As String
        Get
            ' Shared, so the name can be read without an instance.
            Return "Combo"
        End Get
    End Property

    Public Property DefaultButton() As Integer Implements WidgetControl.IDialog.DefaultButton
        Get
            If Not ImmediateParentForm Is Nothing Then
                Return ImmediateParentForm.DefaultButton
            End If
            Return 0
        End Get
        Set(ByVal value As Integer)
            If Not ImmediateParentForm Is Nothing Then
                ImmediateParentForm.DefaultButton = value
            End If
        End Set

    End Property

    Public Property DialogButtons() As String() Implements WidgetControl.IDialog.DialogButtons
        Get
            If Not ImmediateParentForm Is Nothing Then
                Return ImmediateParentForm.DialogButtons
            End If
            Return Nothing
        End Get
        Set(ByVal value() As String)
            If Not ImmediateParentForm Is Nothing Then
                ImmediateParentForm.DialogButtons = value
            End If
        End Set

    End Property

    Public ReadOnly Property DefaultButtons() As String() Implements WidgetControl.IDialog.DefaultButtons
        Get
            ' A new array is built on each read, so callers can change it without affecting later
            ' reads.
            DefaultButtons = New String() {"OK", "Cancel"}

        End Get
    End Property

    ''' <summary>
    ''' Call once the control is on its WidgetDialog and after the prompt, items and font are set,
    ''' since both adjust methods measure current bounds. The Width and Height setters clear the
    ''' host's AutoSize, which routes later calls to FixedSizeAdjust.
    ''' </summary>
    Public Sub FinalizeLayout() Implements WidgetControl.IDialog.FinalizeLayout
        Me.SuspendLayout()
        If Me.ImmediateParentForm.AutoSize Then
            Me.AutoSizeAdjust()
        Else : Me.FixedSizeAdjust()
        End If
        Me.ResumeLayout()
        Me.PerformLayout()

    End Sub

    '=======================================================================
    'Here is the widget attributes
    Public Property Background() As System.Drawing.Color Implements WidgetControl.IDialogAttributes.Background
        Get
            Return Me.ImmediateParentForm.BackColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            Me.ImmediateParentForm.BackColor = value
        End Set
    End Property

    Public Property Border() As Boolean Implements WidgetControl.IDialogAttributes.Border
        Get
            ' Combo-level attributes from here on are passed straight to the inner combo box and
            ' are not stored in this control.
            Return Me.m_ComboBox.Border
        End Get
        Set(ByVal value As Boolean)
            Me.m_ComboBox.Border = value
        End Set
    End Property

    Public Property Closeable() As Boolean Implements WidgetControl.IDialog.Closeable
        Get
            Return Me.ImmediateParentForm.Closeable
        End Get
        Set(ByVal value As Boolean)
            Me.ImmediateParentForm.Closeable = value
        End Set
    End Property

    Public Property Columns() As Integer Implements WidgetControl.IDialog.Columns
        Get
            Return Me.m_ComboBox.Columns
        End Get
        Set(ByVal Value As Integer)
            ' Columns also raises m_ColumsSet, which the other setters do not touch.
            Me.m_ComboBox.Columns = Value
            m_ColumsSet = True
        End Set
    End Property

    Public Property DropDownButton() As Boolean
        Get
            Return Me.m_ComboBox.DropDownButton
        End Get
        Set(ByVal value As Boolean)
            Me.m_ComboBox.DropDownButton = value
        End Set
    End Property

    Public Property Editable() As Boolean
        Get
            Return Me.m_ComboBox.Editable
        End Get
        Set(ByVal value As Boolean)
            Me.m_ComboBox.Editable = value
        End Set
    End Property

    Public Property Focus() As Boolean
        Get
            Return Me.m_ComboBox.Focus
        End Get
        Set(ByVal value As Boolean)
            Me.m_ComboBox.Focus = value
        End Set
    End Property


    Public Property Justification() As WidgetControl.DialogJustification Implements WidgetControl.IDialog.Justification
        Get
            ' Only TopLeft reads back as LeftJust; any other label alignment, including ones set
            ' outside this property, reads as Centered.
            If Me.m_Label.TextAlign = System.Drawing.ContentAlignment.TopLeft Then
                Return DialogJustification.LeftJust
            Else : Return DialogJustification.Centered
            End If
        End Get
        Set(ByVal value As WidgetControl.DialogJustification)
            ' Values other than Centered and LeftJust leave the alignment unchanged.
            Select Case value
                Case DialogJustification.Centered
                    Me.m_Label.TextAlign = System.Drawing.ContentAlignment.TopCenter
                Case DialogJustification.LeftJust
                    Me.m_Label.TextAlign = System.Drawing.ContentAlignment.TopLeft
            End Select
        End Set
    End Property


    Public ReadOnly Property ItemCount() As Integer
        Get
            Return Me.m_ComboBox.ItemCount
        End Get
    End Property

    Public Property Items() As String()
        Get
            Return Me.m_ComboBox.Items
        End Get
        Set(ByVal Value() As String)
            Me.m_ComboBox.Items = Value
        End Set
    End Property

    Public Property ListBackground() As System.Drawing.Color
        Get
            Return Me.m_ComboBox.ListBackground
        End Get
        Set(ByVal value As System.Drawing.Color)
            ' Setting the list background also sets the combo's general Background, so the two
            ' stay the same color.
            Me.m_ComboBox.ListBackground = value
            Me.m_ComboBox.Background = value
        End Set
    End Property

    Public Property ListPen() As System.Drawing.Color
        Get
            Return Me.m_ComboBox.ListPen
        End Get
        Set(ByVal Value As System.Drawing.Color)
            Me.m_ComboBox.ListPen = Value
        End Set
    End Property

    Public Property Pen() As System.Drawing.Color Implements WidgetControl.IDialog.Pen
        Get
            Return Me.m_ComboBox.Pen
        End Get
        Set(ByVal value As System.Drawing.Color)
            ' The pen colors both the prompt and the combo, but the getter reports only the
            ' combo's color.
            Me.m_Label.ForeColor = value
            Me.m_ComboBox.Pen = value
        End Set
    End Property

    Public Property Rows() As Integer Implements WidgetControl.IDialog.Rows
        Get
            Return Me.m_ComboBox.Rows
        End Get
        Set(ByVal Value As Integer)
            Me.m_ComboBox.Rows = Value
        End Set
    End Property

    Public Property Scrollbar() As Boolean
        Get
            Return Me.m_ComboBox.Scrollbar
        End Get
        Set(ByVal Value As Boolean)
            Me.m_ComboBox.Scrollbar = Value
        End Set
    End Property

    Public Property Selection() As Integer
        Get
            Return Me.m_ComboBox.Selection
        End Get
        Set(ByVal value As Integer)
            Me.m_ComboBox.Selection = value
        End Set
    End Property

    Public Property Sensitive() As Boolean
        Get
            Return Me.m_ComboBox.Sensitive
        End Get
        Set(ByVal value As Boolean)
            Me.m_ComboBox.Sensitive = value
        End Set
    End Property

    Public WriteOnly Property ShowList() As Boolean
        Set(ByVal value As Boolean)
            ' Write-only: the list state is pushed to the combo and cannot be read back through
            ' this control.
            Me.m_ComboBox.ShowList = value
        End Set
    End Property

    Public Overrides Property Text() As String
        Get
            ' Text is overridden to mean the combo's text; the prompt is reached through
            ' PromptString instead.
            Return Me.m_ComboBox.Text
        End Get
        Set(ByVal value As String)
            Me.m_ComboBox.Text = value
        End Set
    End Property

    Public Overloads Property Width() As Integer Implements WidgetControl.IDialogAttributes.Width
        Get
            If Not ImmediateParentForm Is Nothing Then
                Return ImmediateParentForm.Width
            End If
            Return MyBase.Width
        End Get
        Set(ByVal Value As Integer)
            ' Values of 160 or less are ignored without an error. An accepted value turns off the
            ' host's AutoSize, so the next FinalizeLayout keeps this size instead of recomputing
            ' it. The getter reports the form's width, not this control's.
            If Value > 160 Then
                If Not ImmediateParentForm Is Nothing Then
                    ImmediateParentForm.AutoSize = False
                    ImmediateParentForm.Width = Value
                Else : Me.ParentForm.Width = Value
                End If
            End If
        End Set
    End Property

    Public Overloads Property Height() As Integer Implements WidgetControl.IDialogAttributes.Height
        Get
            If Not ImmediateParentForm Is Nothing Then
                Return ImmediateParentForm.Height
            End If
            Return MyBase.Height
        End Get
        Set(ByVal Value As Integer)
            ' Same rule as Width: heights of 160 or less are ignored, and an accepted height
            ' switches the host to fixed sizing.
            If Value > 160 Then
                If Not ImmediateParentForm Is Nothing Then
                    ImmediateParentForm.AutoSize = False
                    ImmediateParentForm.Height = Value
                Else : Me.ParentForm.Height = Value
                End If
            End If
        End Set
    End Property

    Public Property X() As Integer Implements WidgetControl.IDialogAttributes.X
        Get
            Return Me.ImmediateParentForm.Location.X
        End Get
        Set(ByVal value As Integer)
            ' StartPosition is switched to Manual so the form uses the assigned Location when
            ' shown, instead of its default placement.
            Me.ImmediateParentForm.StartPosition = System.Windows.Forms.FormStartPosition.Manual
            Me.ImmediateParentForm.Location = _
                New System.Drawing.Point(value, Me.ImmediateParentForm.Location.Y)
        End Set
    End Property

    Public Property Y() As Integer Implements WidgetControl.IDialogAttributes.Y
        Get
            Return Me.ImmediateParentForm.Location.Y
        End Get
        Set(ByVal value As Integer)
            ' As with X, the other coordinate is kept from the form's current location.
            Me.ImmediateParentForm.StartPosition = System.Windows.Forms.FormStartPosition.Manual
            Me.ImmediateParentForm.Location = _
                New System.Drawing.Point(Me.ImmediateParentForm.Location.X, value)
        End Set
    End Property

    'Specific widget properties
    Public Property PromptString() As String Implements WidgetControl.IDialog.PromptString
        Get
            Return Me.m_Label.Text
        End Get
        Set(ByVal value As String)
            ' Changing the prompt does not move anything; the label and combo are repositioned
            ' only on the next FinalizeLayout.
            m_Label.Text = value
        End Set
    End Property

End Class
