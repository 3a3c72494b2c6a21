''' <summary>
''' Stands in for the layout commands .NET's designer provides: align, make the same size, spacing
''' and z-order of the selected controls, relative to the primary selection. Mono's designer
''' registers none of them, so the layout toolbar's GlobalInvoke found nothing. Each command is
''' added to the menu command service only where none is registered.
''' </summary>
Public Class LayoutCommands
    ' The step of the spacing commands: the design form's grid.
    Private Const GridStep As Integer = 8
    Private m_services As IServiceProvider

    Public Shared Sub AddTo(ByVal menuService As System.ComponentModel.Design.IMenuCommandService, ByVal services As IServiceProvider)
        Dim commands As New LayoutCommands
        commands.m_services = services
        For Each id As System.ComponentModel.Design.CommandID In Ids()
            If menuService.FindCommand(id) Is Nothing Then menuService.AddCommand(New System.ComponentModel.Design.MenuCommand(AddressOf commands.Invoke, id))
        Next
    End Sub

    Private Shared Function Ids() As System.ComponentModel.Design.CommandID()
        Return {System.ComponentModel.Design.StandardCommands.AlignLeft, System.ComponentModel.Design.StandardCommands.AlignHorizontalCenters, System.ComponentModel.Design.StandardCommands.AlignRight, System.ComponentModel.Design.StandardCommands.AlignTop, _
            System.ComponentModel.Design.StandardCommands.AlignVerticalCenters, System.ComponentModel.Design.StandardCommands.AlignBottom, System.ComponentModel.Design.StandardCommands.SizeToControlWidth, System.ComponentModel.Design.StandardCommands.SizeToControlHeight, _
            System.ComponentModel.Design.StandardCommands.SizeToControl, System.ComponentModel.Design.StandardCommands.HorizSpaceMakeEqual, System.ComponentModel.Design.StandardCommands.HorizSpaceIncrease, System.ComponentModel.Design.StandardCommands.HorizSpaceDecrease, _
            System.ComponentModel.Design.StandardCommands.VertSpaceMakeEqual, System.ComponentModel.Design.StandardCommands.VertSpaceIncrease, System.ComponentModel.Design.StandardCommands.VertSpaceDecrease, System.ComponentModel.Design.StandardCommands.BringToFront, _
            System.ComponentModel.Design.StandardCommands.SendToBack, System.ComponentModel.Design.StandardCommands.BringForward, System.ComponentModel.Design.StandardCommands.SendBackward}
    End Function

    Private Sub Invoke(ByVal sender As Object, ByVal e As EventArgs)
        Dim id As System.ComponentModel.Design.CommandID = CType(sender, System.ComponentModel.Design.MenuCommand).CommandID
        Dim selection = CType(m_services.GetService(GetType(System.ComponentModel.Design.ISelectionService)), System.ComponentModel.Design.ISelectionService)
        Dim changes = CType(m_services.GetService(GetType(System.ComponentModel.Design.IComponentChangeService)), System.ComponentModel.Design.IComponentChangeService)
        Dim primary As Control = TryCast(selection.PrimarySelection, Control)
        If primary Is Nothing Then Return
        Dim p As Rectangle = primary.Bounds
        Dim byX As List(Of Control) = selection.GetSelectedComponents().OfType(Of Control)().OrderBy(Function(c) c.Left).ToList()
        Dim byY As List(Of Control) = byX.OrderBy(Function(c) c.Top).ToList()
        ' The gaps that spread the controls evenly between the first and the last.
        Dim gapX As Integer = 0, gapY As Integer = 0
        If byX.Count > 1 Then
            gapX = (byX.Max(Function(c) c.Right) - byX(0).Left - byX.Sum(Function(c) c.Width)) \ (byX.Count - 1)
            gapY = (byY.Max(Function(c) c.Bottom) - byY(0).Top - byY.Sum(Function(c) c.Height)) \ (byY.Count - 1)
        End If
        Dim x As Integer = If(byX.Count > 0, byX(0).Left, 0), y As Integer = If(byY.Count > 0, byY(0).Top, 0)
        For Each c As Control In byX
            Dim b As Rectangle = c.Bounds
            Dim i As Integer = byX.IndexOf(c), j As Integer = byY.IndexOf(c)
            If id Is System.ComponentModel.Design.StandardCommands.AlignLeft Then
                b.X = p.Left
            ElseIf id Is System.ComponentModel.Design.StandardCommands.AlignHorizontalCenters Then
                b.X = p.Left + (p.Width - b.Width) \ 2
            ElseIf id Is System.ComponentModel.Design.StandardCommands.AlignRight Then
                b.X = p.Right - b.Width
            ElseIf id Is System.ComponentModel.Design.StandardCommands.AlignTop Then
                b.Y = p.Top
            ElseIf id Is System.ComponentModel.Design.StandardCommands.AlignVerticalCenters Then
                b.Y = p.Top + (p.Height - b.Height) \ 2
            ElseIf id Is System.ComponentModel.Design.StandardCommands.AlignBottom Then
                b.Y = p.Bottom - b.Height
            ElseIf id Is System.ComponentModel.Design.StandardCommands.SizeToControlWidth OrElse id Is System.ComponentModel.Design.StandardCommands.SizeToControl Then
                b.Width = p.Width
                If id Is System.ComponentModel.Design.StandardCommands.SizeToControl Then b.Height = p.Height
            ElseIf id Is System.ComponentModel.Design.StandardCommands.SizeToControlHeight Then
                b.Height = p.Height
            ElseIf id Is System.ComponentModel.Design.StandardCommands.HorizSpaceMakeEqual Then
                b.X = byX(0).Left + byX.Take(i).Sum(Function(o) o.Width + gapX)
            ElseIf id Is System.ComponentModel.Design.StandardCommands.HorizSpaceIncrease OrElse id Is System.ComponentModel.Design.StandardCommands.HorizSpaceDecrease Then
                b.X += If(id Is System.ComponentModel.Design.StandardCommands.HorizSpaceIncrease, i, -i) * GridStep
            ElseIf id Is System.ComponentModel.Design.StandardCommands.VertSpaceMakeEqual Then
                b.Y = byY(0).Top + byY.Take(j).Sum(Function(o) o.Height + gapY)
            ElseIf id Is System.ComponentModel.Design.StandardCommands.VertSpaceIncrease OrElse id Is System.ComponentModel.Design.StandardCommands.VertSpaceDecrease Then
                b.Y += If(id Is System.ComponentModel.Design.StandardCommands.VertSpaceIncrease, j, -j) * GridStep
            Else
                ' Z-order: the front of a parent's controls is index 0.
                If id Is System.ComponentModel.Design.StandardCommands.BringToFront Then c.BringToFront()
                If id Is System.ComponentModel.Design.StandardCommands.SendToBack Then c.SendToBack()
                If id Is System.ComponentModel.Design.StandardCommands.BringForward Then c.Parent.Controls.SetChildIndex(c, Math.Max(0, c.Parent.Controls.GetChildIndex(c) - 1))
                If id Is System.ComponentModel.Design.StandardCommands.SendBackward Then c.Parent.Controls.SetChildIndex(c, c.Parent.Controls.GetChildIndex(c) + 1)
                changes.OnComponentChanged(c, Nothing, Nothing, Nothing)
            End If
            ' Through the property descriptors, so the change is undoable and marks the project.
            If b.Location <> c.Location Then TypeDescriptor.GetProperties(c)("Location").SetValue(c, b.Location)
            If b.Size <> c.Size Then TypeDescriptor.GetProperties(c)("Size").SetValue(c, b.Size)
        Next
    End Sub
End Class
