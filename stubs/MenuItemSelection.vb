''' <summary>
''' Mono stand-in. Mono's selection UI (UISelectionService) takes every selected component for a
''' Control, and throws when a menu item (a ToolStripItem, which .NET's designer selects like any
''' component) is selected or deselected; the handlers after it then never run. This wraps its
''' handler of the selection service's SelectionChanged so that this cast failure is ignored and
''' the handlers after it run.
''' </summary>
Public NotInheritable Class MenuItemSelection
    Private m_handler As EventHandler

    Public Shared Sub Allow(ByVal selection As System.ComponentModel.Design.ISelectionService)
        Dim field = selection.GetType().GetField("SelectionChanged", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance)
        If field Is Nothing Then
            Return
        End If
        Dim handlers = TryCast(field.GetValue(selection), EventHandler)
        If handlers Is Nothing Then Return
        For Each h As EventHandler In handlers.GetInvocationList()
            If h.Target IsNot Nothing AndAlso h.Target.GetType().Name = "UISelectionService" Then
                RemoveHandler selection.SelectionChanged, h
                Dim wrapper As New MenuItemSelection
                wrapper.m_handler = h
                AddHandler selection.SelectionChanged, AddressOf wrapper.Changed
            End If
        Next
    End Sub

    Private Sub Changed(ByVal sender As Object, ByVal e As EventArgs)
        Try
            m_handler.Invoke(sender, e)
        Catch ex As InvalidCastException
        End Try
    End Sub
End Class
