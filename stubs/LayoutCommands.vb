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
        Dim root As Object = CType(m_services.GetService(GetType(System.ComponentModel.Design.IDesignerHost)), System.ComponentModel.Design.IDesignerHost).RootComponent
        Dim primary As Control = TryCast(selection.PrimarySelection, Control)
        If primary Is Nothing Then Return
        ' The selected controls by left edge, by top edge and in the order the z-order commands take
        ' them (Bring to Front and Send Backward the back-most first, Send to Back and Bring Forward
        ' the front-most first, so that no moved control steps over one moved before it), equal keys in
        ' selection order. The design form (which Mono's Select All selects too) takes no part, and
        ' a control whose container is also selected, as a widget docked in its window, moves with it.
        Dim byX As New List(Of Control), byY As New List(Of Control), byZ As New List(Of Control)
        Dim keysX As New List(Of Integer), keysY As New List(Of Integer), keysZ As New List(Of Integer)
        Dim first As Control = Nothing
        For Each o As Object In selection.GetSelectedComponents()
            Dim c As Control = TryCast(o, Control)
            If c IsNot Nothing AndAlso c IsNot root AndAlso c.Parent IsNot Nothing Then
                If c.Parent Is root OrElse Not selection.GetComponentSelected(c.Parent) Then
                    If first Is Nothing Then first = c
                    InsertBy(byX, keysX, c, c.Left)
                    Dim z As Integer = c.Parent.Controls.GetChildIndex(c)
                    If id Is System.ComponentModel.Design.StandardCommands.BringToFront OrElse id Is System.ComponentModel.Design.StandardCommands.SendBackward Then z = -z
                    InsertBy(byZ, keysZ, c, z)
                End If
            End If
        Next
        For Each c As Control In byX
            InsertBy(byY, keysY, c, c.Top)
        Next
        ' The reference is the primary selection, else the window or container it moves with, else
        ' the first control moved (Mono's Select All makes the design form the primary selection).
        While primary IsNot Nothing AndAlso Not byX.Contains(primary)
            primary = primary.Parent
        End While
        If primary Is Nothing Then primary = first
        If primary Is Nothing Then Return
        Dim p As Rectangle = primary.Bounds
        ' The gaps that spread the controls evenly between the first and the last.
        Dim gapX As Integer = 0, gapY As Integer = 0
        If byX.Count > 1 Then
            Dim right As Integer = byX(0).Right, bottom As Integer = byY(0).Bottom, widths As Integer = 0, heights As Integer = 0
            For Each c As Control In byX
                right = Math.Max(right, c.Right)
                bottom = Math.Max(bottom, c.Bottom)
                widths += c.Width
                heights += c.Height
            Next
            gapX = (right - byX(0).Left - widths) \ (byX.Count - 1)
            gapY = (bottom - byY(0).Top - heights) \ (byY.Count - 1)
        End If
        Dim order As List(Of Control) = byX
        If id Is System.ComponentModel.Design.StandardCommands.BringToFront OrElse id Is System.ComponentModel.Design.StandardCommands.SendToBack OrElse _
            id Is System.ComponentModel.Design.StandardCommands.BringForward OrElse id Is System.ComponentModel.Design.StandardCommands.SendBackward Then
            order = byZ
        End If
        For Each c As Control In order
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
                b.X = byX(0).Left
                For k As Integer = 0 To i - 1
                    b.X += byX(k).Width + gapX
                Next
            ElseIf id Is System.ComponentModel.Design.StandardCommands.HorizSpaceIncrease OrElse id Is System.ComponentModel.Design.StandardCommands.HorizSpaceDecrease Then
                If id Is System.ComponentModel.Design.StandardCommands.HorizSpaceIncrease Then
                    b.X += i * GridStep
                Else
                    b.X -= i * GridStep
                End If
            ElseIf id Is System.ComponentModel.Design.StandardCommands.VertSpaceMakeEqual Then
                b.Y = byY(0).Top
                For k As Integer = 0 To j - 1
                    b.Y += byY(k).Height + gapY
                Next
            ElseIf id Is System.ComponentModel.Design.StandardCommands.VertSpaceIncrease OrElse id Is System.ComponentModel.Design.StandardCommands.VertSpaceDecrease Then
                If id Is System.ComponentModel.Design.StandardCommands.VertSpaceIncrease Then
                    b.Y += j * GridStep
                Else
                    b.Y -= j * GridStep
                End If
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

    ' Puts c into the list before the first control with a greater key, so equal keys keep their
    ' order.
    Private Shared Sub InsertBy(ByVal list As List(Of Control), ByVal keys As List(Of Integer), ByVal c As Control, ByVal key As Integer)
        Dim i As Integer = 0
        While i < keys.Count AndAlso keys(i) <= key
            i += 1
        End While
        list.Insert(i, c)
        keys.Insert(i, key)
    End Sub
End Class
