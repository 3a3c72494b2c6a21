Option Explicit On

Partial Class WXYGraph
    Inherits System.Windows.Forms.UserControl

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        'Dispose of the graphics objects
        For Each trace As XYGraphTrace In m_traces
            trace.Dispose()
        Next
        If m_truePen IsNot Nothing Then
            m_truePen.Dispose()
        End If
        If m_trueBrush IsNot Nothing Then
            m_trueBrush.Dispose()
        End If
        If (m_LabelFont IsNot Nothing AndAlso Not m_LabelFont.IsSystemFont) Then
            m_LabelFont.Dispose()
        End If
        If m_NumberFont IsNot Nothing AndAlso Not m_NumberFont.IsSystemFont Then
            m_NumberFont.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
