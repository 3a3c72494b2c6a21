''' <summary>
''' The design surface's undo engine: it keeps the units the designer records, so that Undo and
''' Redo can step back and forth through them.
''' </summary>
Public Class UndoEngineExt
    Inherits System.ComponentModel.Design.UndoEngine

    Private m_undoStack As New Stack(Of UndoUnit)
    Private m_redoStack As New Stack(Of UndoUnit)
    ' Mono's undo brings a removed control back without its parent: the parents of removed
    ' controls are kept by name, to put them back.
    Private m_parents As New Dictionary(Of String, String)

    Public Sub New(ByVal provider As IServiceProvider)
        MyBase.New(provider)
        Dim changes = CType(GetService(GetType(System.ComponentModel.Design.IComponentChangeService)), System.ComponentModel.Design.IComponentChangeService)
        AddHandler changes.ComponentRemoving, AddressOf OnComponentRemoving
    End Sub

    Private Sub OnComponentRemoving(ByVal sender As Object, ByVal e As System.ComponentModel.Design.ComponentEventArgs)
        Dim c As Control = TryCast(e.Component, Control)
        If c IsNot Nothing AndAlso c.Parent IsNot Nothing AndAlso c.Parent.Site IsNot Nothing Then m_parents(c.Site.Name) = c.Parent.Site.Name
    End Sub

    Private Sub RestoreParents()
        Dim host = CType(GetService(GetType(System.ComponentModel.Design.IDesignerHost)), System.ComponentModel.Design.IDesignerHost)
        For Each comp As IComponent In host.Container.Components
            Dim c As Control = TryCast(comp, Control)
            If c IsNot Nothing AndAlso c IsNot host.RootComponent AndAlso c.Parent Is Nothing AndAlso m_parents.ContainsKey(c.Site.Name) Then
                c.Parent = TryCast(host.Container.Components(m_parents(c.Site.Name)), Control)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A new change ends what can be redone.
    ''' </summary>
    Protected Overrides Sub AddUndoUnit(ByVal unit As UndoUnit)
        m_undoStack.Push(unit)
        m_redoStack.Clear()
    End Sub

    Public Sub Undo()
        If m_undoStack.Count > 0 Then
            Dim unit As UndoUnit = m_undoStack.Pop()
            unit.Undo()
            RestoreParents()
            m_redoStack.Push(unit)
        End If
    End Sub

    Public Sub Redo()
        If m_redoStack.Count > 0 Then
            Dim unit As UndoUnit = m_redoStack.Pop()
            unit.Undo()
            RestoreParents()
            m_undoStack.Push(unit)
        End If
    End Sub
End Class
