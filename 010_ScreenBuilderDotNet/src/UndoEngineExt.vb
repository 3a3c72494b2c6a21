''' <summary>
''' The design surface's undo engine: it keeps the units the designer records, so that Undo and
''' Redo can step back and forth through them.
''' </summary>
Public Class UndoEngineExt
    Inherits System.ComponentModel.Design.UndoEngine

    Private m_undoStack As New Stack(Of UndoUnit)
    Private m_redoStack As New Stack(Of UndoUnit)

    Public Sub New(ByVal provider As IServiceProvider)
        MyBase.New(provider)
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
            m_redoStack.Push(unit)
        End If
    End Sub

    Public Sub Redo()
        If m_redoStack.Count > 0 Then
            Dim unit As UndoUnit = m_redoStack.Pop()
            unit.Undo()
            m_undoStack.Push(unit)
        End If
    End Sub
End Class
