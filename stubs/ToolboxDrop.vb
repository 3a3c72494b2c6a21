''' <summary>
''' Mono stand-in. Mono's designer takes no toolbox item dropped on the design form, where .NET's
''' creates it there. This lets the design form take a toolbox item dragged from the toolbox: it
''' is placed as a double-click places it, its window moved to the drop point.
''' </summary>
Public NotInheritable Class ToolboxDrop
    Public Shared Sub Accept(ByVal surface As HostSurface)
        Dim form As Control = surface.DesignForm
        form.AllowDrop = True
        Dim over As DragEventHandler = Sub(sender As Object, e As DragEventArgs)
                                           If Item(e.Data) IsNot Nothing Then e.Effect = DragDropEffects.Copy
                                       End Sub
        AddHandler form.DragEnter, over
        AddHandler form.DragOver, over
        AddHandler form.DragDrop, Sub(sender As Object, e As DragEventArgs)
                                      Dim tool As System.Drawing.Design.ToolboxItem = Item(e.Data)
                                      If tool Is Nothing Then Return
                                      Dim host As System.ComponentModel.Design.IDesignerHost = surface.DesignerHost
                                      CType(host.GetDesigner(host.RootComponent), System.Drawing.Design.IToolboxUser).ToolPicked(tool)
                                      Dim window = TryCast(surface.CurrentlySelectedObject, Control)
                                      If window IsNot Nothing AndAlso window.Parent Is form Then
                                          TypeDescriptor.GetProperties(window)("Location").SetValue(window, form.PointToClient(New Point(e.X, e.Y)))
                                      End If
                                  End Sub
    End Sub

    Private Shared Function Item(ByVal data As IDataObject) As System.Drawing.Design.ToolboxItem
        For Each format As String In data.GetFormats()
            If TypeOf data.GetData(format) Is System.Drawing.Design.ToolboxItem Then Return CType(data.GetData(format), System.Drawing.Design.ToolboxItem)
        Next
        Return Nothing
    End Function
End Class
