''' <summary>
''' Mono stand-in. Mono's designer takes no toolbox item dropped on the design form, where .NET's
''' creates it there. This lets the design form take a toolbox item dragged from the toolbox: it
''' is placed as a double-click with no panel selected places it, in a new window moved to the
''' drop point.
''' </summary>
Public NotInheritable Class ToolboxDrop
    Private m_surface As HostSurface

    Public Shared Sub Accept(ByVal surface As HostSurface)
        Dim drop As New ToolboxDrop
        drop.m_surface = surface
        Dim form As Control = surface.DesignForm
        form.AllowDrop = True
        AddHandler form.DragEnter, AddressOf drop.Over
        AddHandler form.DragOver, AddressOf drop.Over
        AddHandler form.DragDrop, AddressOf drop.Dropped
    End Sub

    Private Sub Over(ByVal sender As Object, ByVal e As DragEventArgs)
        If Item(e.Data) IsNot Nothing Then
            e.Effect = DragDropEffects.Copy
        End If
    End Sub

    Private Sub Dropped(ByVal sender As Object, ByVal e As DragEventArgs)
        Dim tool As System.Drawing.Design.ToolboxItem = Item(e.Data)
        If tool Is Nothing Then
            Return
        End If
        Dim form As Control = m_surface.DesignForm
        m_surface.CurrentlySelectedObject = form
        Dim host As System.ComponentModel.Design.IDesignerHost = m_surface.DesignerHost
        CType(host.GetDesigner(host.RootComponent), System.Drawing.Design.IToolboxUser).ToolPicked(tool)
        Dim window = TryCast(m_surface.CurrentlySelectedObject, Control)
        If window IsNot Nothing AndAlso window.Parent Is form Then
            TypeDescriptor.GetProperties(window)("Location").SetValue(window, form.PointToClient(New Point(e.X, e.Y)))
        End If
    End Sub

    Private Shared Function Item(ByVal data As IDataObject) As System.Drawing.Design.ToolboxItem
        For Each format As String In data.GetFormats()
            If TypeOf data.GetData(format) Is System.Drawing.Design.ToolboxItem Then Return CType(data.GetData(format), System.Drawing.Design.ToolboxItem)
        Next
        Return Nothing
    End Function
End Class
