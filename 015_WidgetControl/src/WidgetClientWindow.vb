' Clips the window to the area its child controls cover, so only those areas belong to the window.
' A ContainedForm child is wired to BeginMove, Move and Resize when added, and unwired when
' removed or when the window is disposed. BeginMove opens the region to the whole client rectangle
' while the child is dragged, and Move or Resize then shrink it back to the children's bounds.
' SetTopMost uses the activation flag to decide whether TopMost may be cleared.
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Resources
Imports System.Security
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
''' <summary>
''' Create a form suitable for use as an invisible revovery window for a WidgetForm or WidgetDialog
''' </summary>
Partial Public Class WidgetClientWindow : Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' True from Activated until Deactivate or LostFocus; while it is set, SetTopMost(False) leaves
    ''' TopMost on.
    ''' </summary>
    Private m_activated As Boolean

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InstitializeComponent() call
    End Sub
    Private Delegate Sub SetTopMostDelegate(ByVal value As Boolean)
    Public Sub SetTopMost(ByVal value As Boolean)

        If InvokeRequired Then
            ' Re-enters this method on the thread that owns the window, so TopMost is only ever
            ' written from that thread.
            Invoke(New SetTopMostDelegate(AddressOf SetTopMost), value)
        Else
            If Not value Then
                If Not m_activated Then TopMost = False
            Else
                If Not TopMost Then TopMost = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Depth-first search that returns True as soon as c or any descendant reports focus.
    ''' </summary>
    Private Function recursiveIsFocused(c As Control) As Boolean
        If c.Focused Then
            Return True
        Else
            For Each ctrl As Control In c.Controls
                If recursiveIsFocused(ctrl) Then Return True
            Next
        End If
        Return False
    End Function
    Private Sub WidgetClientWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        m_activated = True
    End Sub

    Private Sub WidgetClientWindow_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        m_activated = False
    End Sub

    Private Sub WidgetClientWindow_Disposed(ByVal sender As Object, _
           ByVal e As System.EventArgs) Handles Me.Disposed
        ' Unwires ContainedForm children still present at disposal; OnControlRemoved does the same
        ' for children removed earlier.
        For Each ctrl As Control In Controls
            Dim ctr As ContainedForm = TryCast(ctrl, ContainedForm)
            If ctr IsNot Nothing Then
                RemoveHandler ctr.BeginMove, AddressOf ChildBeginMove
                RemoveHandler ctr.Move, AddressOf SetRegions
                RemoveHandler ctr.Resize, AddressOf SetRegions
            End If
        Next
    End Sub
    'Prevents the topmost==true state persisting when activation is lost
    Private Sub WidgetClientWindow_LostFocus(sender As Object, e As EventArgs) Handles Me.LostFocus
        m_activated = False
        Me.TopMost = False
    End Sub
    Protected Overrides Sub OnControlAdded(e As ControlEventArgs)
        Dim cf As ContainedForm = TryCast(e.Control, ContainedForm)
        If cf IsNot Nothing Then
            AddHandler cf.BeginMove, AddressOf ChildBeginMove
            AddHandler cf.Move, AddressOf SetRegions
            AddHandler cf.Resize, AddressOf SetRegions
        End If
        ' The region is recomputed before the base call, so ControlAdded handlers already see the
        ' new child's area.
        SetRegions(Me, System.EventArgs.Empty)
        MyBase.OnControlAdded(e)
    End Sub

    Protected Overrides Sub OnControlRemoved(ByVal e As ControlEventArgs)
        Dim cf As ContainedForm = TryCast(e.Control, ContainedForm)
        If cf IsNot Nothing Then
            RemoveHandler cf.BeginMove, AddressOf ChildBeginMove
            RemoveHandler cf.Move, AddressOf SetRegions
            RemoveHandler cf.Resize, AddressOf SetRegions
        End If
        SetRegions(Me, System.EventArgs.Empty)
        MyBase.OnControlRemoved(e)
    End Sub

    Private Sub ChildBeginMove(sender As Object, e As EventArgs)
        ' While a child is dragged, its new position is not clipped away; the Move and Resize that
        ' follow restore a tight region.
        Region = New Region(ClientRectangle)
    End Sub

    Private Sub SetRegions(sender As Object, e As EventArgs)

        If Controls.Count > 0 Then
            ' Children at (0,0,100,50) and (200,0,50,50) give two rectangles, and the 100-pixel
            ' gap between them is outside the window.
            Dim r As New Region(Controls(0).Bounds)
            If Controls.Count > 1 Then
                For i = 1 To Controls.Count - 1
                    r.Union(Controls(i).Bounds)
                Next
            End If
            Region = r
        Else
            ' With no children the window keeps a 1x1 region rather than its full client area.
            Region = New Region(New Rectangle(0, 0, 1, 1))
        End If
    End Sub

    Private Sub WidgetClientWindow_MouseClick(sender As Object, e As MouseEventArgs) Handles Me.MouseClick
        ' Clicks on the form's own surface go to WidgetManagement, with coordinates relative to
        ' this form.
        WidgetManagement.SetHTBForegroundWindow()
        WidgetManagement.PassMouseThrough(e.X, e.Y)
    End Sub
End Class
