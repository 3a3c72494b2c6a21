''' <summary>
''' Keeps its child controls centred as one horizontal group by changing only the left padding.
''' Adding or removing a control hooks or unhooks that control's Resize to the same handler as the
''' panel's own Resize. Any size change then recomputes the padding from the span between the first
''' control's left edge and the last control's right edge.
''' </summary>
Public Class CustomFlowLayoutPanel
    Inherits FlowLayoutPanel

    Sub New()

    End Sub
    Private Sub CustomFlowLayoutPanel_ControlAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlAdded
        AddHandler e.Control.Resize, AddressOf CustomFlowLayoutPanel_Resize
        ResizeControls()
    End Sub

    Private Sub CustomFlowLayoutPanel_ControlRemoved(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlRemoved
        RemoveHandler e.Control.Resize, AddressOf CustomFlowLayoutPanel_Resize
        ResizeControls()
    End Sub

    Private Sub ResizeControls()
        If (Me.Controls.Count > 0) Then
            Dim widget_size As Integer = Me.Controls(Me.Controls.Count - 1).Right - Me.Controls(0).Left
            Dim pad As Integer = CInt((Me.Width - widget_size) / 2.0) - 3
            Me.Padding = New Padding(pad, 0, 0, 0)
        End If
    End Sub
    Private Sub CustomFlowLayoutPanel_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ResizeControls()
    End Sub

End Class
