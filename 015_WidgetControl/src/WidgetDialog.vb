Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Resources
Imports System.Security
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
''' <summary>
''' Creates a Widget to display a series of Widget objects
''' and a series of buttons to close the dialog
''' </summary>
''' <remarks>This Widget acts as a dialog while most receive
''' only the focus when the user chooses to interact with it.
''' Only one dialog is allowed to be open at a time, which
''' will cause other dialogs to be closed automatically</remarks>
Partial Public Class WidgetDialog : Inherits WidgetForm

    Private m_focusControl As Integer
    Private m_setFocusControl As Control

    ''' <summary>
    ''' -1 until a button is clicked. Closing by timeout or by any other means leaves the value
    ''' unchanged.
    ''' </summary>
    Private m_selectedButton As Short = -1
    Private m_dialogButtons() As String

    Public Sub New()

        ' This call is required by the generated code.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Walks the buttons from the end because disposing a control removes it from its parent's
    ''' Controls, and a forward loop would skip items. Every child of the panel is expected to be a
    ''' Button.
    ''' </summary>
    Private Sub WidgetDialog_Disposed(sender As Object, e As System.EventArgs) Handles Me.Disposed
        'Release the dialog buttons
        For intCount = m_buttonPanel.Controls.Count - 1 To 0 Step -1
            Dim b As Button
            b = m_buttonPanel.Controls(intCount)
            RemoveHandler b.Click, AddressOf Button_Click
            b.Dispose()
        Next
    End Sub

    Public Overloads Sub AddDDialogControl(DialogControl As Control)
        'Set the dialog's content to the desired form and Widget. This is a dialog
        MainPanel.Controls.Add(DialogControl)
        DialogControl.Dock = DockStyle.Fill
    End Sub

    ''' <summary>
    ''' Only grows the dialog: the client width is raised to MinBPWidth when smaller and is never
    ''' reduced.
    ''' </summary>
    Public Sub AdjustBPSize()
        'Widen the button panel if needed
        Panel2.Width = 10
        Dim intWidth As Integer = MinBPWidth()
        If ClientSize.Width < intWidth Then
            ClientSize = New Size(intWidth, ClientSize.Height)
            m_buttonPanel.Size = New Size(intWidth, m_buttonPanel.Height)
        End If
    End Sub

    ''' <summary>
    ''' Negative arguments shrink the window, but the width is never reduced below MinBPWidth.
    ''' Example: 200x100 with (-50, 10) and a MinBPWidth of 180 becomes 180x110.
    ''' </summary>
    Public Sub AutoSizeInflate(ByVal ByWidth As Integer, ByVal ByHeight As Integer)
        'Inflate or deflate the NON-CLIENTRECT portion of the dialog by
        'AutoSize the dialog window with the control and button panels
        'May be used when a border is required to keep the MainPanel from
        'seeing the edge of the form.
        'To use a gap instead, build the Control in a Panel with a top level
        'properties of dockstyle.fill, autosize=true, and padding suitable for a gap
        Dim w As Integer = Me.Size.Width + ByWidth
        Dim h As Integer = Me.Size.Height + ByHeight

        Dim MinWidth As Integer = MinBPWidth()
        If w < MinWidth Then w = MinWidth

        Me.Size = New Size(w, h)
        LayoutAfterResize()

    End Sub
    ''' <summary>
    ''' Mono's layout docks no panel while AutoSize finds the dialog big enough, so after a resize
    ''' one pass is made with AutoSize off.
    ''' </summary>
    Private Sub LayoutAfterResize()
        Me.AutoSize = False
        Me.PerformLayout()
        Me.AutoSize = True
    End Sub
    ''' <summary>
    ''' The span runs from the first button's left edge to the last button's right edge, plus 20.
    ''' Example: left 15 and right 215 give 220. Returns 0 with no buttons, and relies on the panel
    ''' placing buttons left to right in the order added.
    ''' </summary>
    Public Function MinBPWidth() As Integer
        'Determine the width needed for the button panel
        Dim Count As Integer = m_buttonPanel.Controls.Count
        If Count = 0 Then Return 0
        Dim b1 As Button = m_buttonPanel.Controls(0)
        'assumes that first button on the left side is narrowest within the panel
        Dim b2 As Button = m_buttonPanel.Controls(m_buttonPanel.Controls.Count - 1)
        'assumes that last button on the right side is widest within the panel
        Dim x1 As Integer = b1.Bounds.Left
        Dim x2 As Integer = b2.Bounds.Right
        Dim space As Integer = 20
        '5 left; 5 between; 5 right
        Return x2 - x1 + space
    End Function

    Public Function GetSelectedButton() As Short
        'Return the index of the button last selected by a user
        'assume that the button has been selected and the Widget closed
        Return m_selectedButton
    End Function
    Public Property DefaultButton As Integer
        ''' <summary>
        ''' Gets or sets the button to be enabled by default
        ''' </summary>
        ''' <value>An Integer corresponding to the index (base 0)
        ''' of the button to be enabled</value>
        ''' <returns>An Integer corresponding to the index (base 0) 
        ''' of the default button</returns>
        ''' <remarks>If the value is outside of the range of
        ''' buttons displayed, no change happens</remarks>

        Get
            ' IndexOf returns -1 when AcceptButton is not one of the panel's buttons.
            If TypeOf (Me.AcceptButton) Is Button Then
                Return m_buttonPanel.Controls.IndexOf(AcceptButton)
            Else
                Return -1
            End If
        End Get
        Set(ByVal value As Integer)
            ' Values below -1 or past the last button are ignored, and -1 clears AcceptButton.
            If value >= -1 And value < m_buttonPanel.Controls.Count Then
                If value > -1 Then

                    Dim b As System.Windows.Forms.Button
                    b = CType(m_buttonPanel.Controls(value), System.Windows.Forms.Button)
                    b.BackColor = SystemColors.Control
                    AcceptButton = b
                    b.Select()
                Else
                    AcceptButton = Nothing
                End If
            End If
        End Set
    End Property

    Public Property DialogButtons() As String()
        ''' <summary>
        ''' Gets or sets the content and number of buttons
        ''' </summary>
        ''' <value>A String Array containing each button display
        ''' text value</value>
        ''' <returns>A String Array containing the text display
        ''' for each button</returns>
        ''' <remarks>If a null is passed, the button panel will
        ''' be empty and sized accordingly</remarks>
        Get
            Return m_dialogButtons
        End Get
        Set(ByVal value() As String)
            Dim def As Integer
            ' The default index is read before the old buttons are cleared. It is applied again at
            ' the end when the new set still has that many buttons.
            def = DefaultButton
            Dim msg As String
            Me.m_dialogButtons = value
            Dim oldButtons(Me.m_buttonPanel.Controls.Count - 1) As Control
            Me.m_buttonPanel.Controls.CopyTo(oldButtons, 0)
            Me.m_buttonPanel.Controls.Clear()
            For Each oldButton As Control In oldButtons
                oldButton.Dispose()
            Next
            Me.m_buttonPanel.SuspendLayout()
            ' Estimated width is 5 plus each button's width and 10 for its margins. Example: two
            ' 75-wide buttons give 175, and the client is widened to this when the panel is
            ' narrower.
            Dim intButtonTotalWidth As Integer = 5
            If Me.m_dialogButtons IsNot Nothing Then
                For Each msg In Me.m_dialogButtons
                    'this is a required dialog of type button (AFAIK)
                    Dim b As Button
                    b = New Button
                    b.AutoSize = True
                    b.Margin = New System.Windows.Forms.Padding(5)
                    b.BackColor = SystemColors.Control
                    b.Text = msg
                    m_buttonPanel.Controls.Add(b)
                    intButtonTotalWidth += b.Size.Width + 10
                    AddHandler b.Click, AddressOf Button_Click
                Next
            End If
            m_buttonPanel.ResumeLayout()
            m_buttonPanel.PerformLayout()
            AdjustBPSize()
            If intButtonTotalWidth > m_buttonPanel.Size.Width Then ClientSize = New Size(intButtonTotalWidth, ClientSize.Height)
            LayoutAfterResize()

            DefaultButton = def

        End Set
    End Property

    Private Sub Button_Click(sender As Object, e As EventArgs)
        'Process a button click and close the Widget
        m_selectedButton = Convert.ToInt16(Me.m_buttonPanel.Controls.IndexOf(DirectCast(sender, Control)))
        Me.Close()
    End Sub


    Private Sub m_autoTimeout_Tick(sender As System.Object, e As System.EventArgs) Handles m_autoTimeout.Tick
        ' Stopped first so the tick does not repeat while the form closes. The selected button
        ' keeps its value, which is -1 if none was clicked.
        m_autoTimeout.Stop()
        Me.Close()
    End Sub

    Private Sub WidgetDialog_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.BringToFront()
        Me.Activate()
    End Sub
End Class
