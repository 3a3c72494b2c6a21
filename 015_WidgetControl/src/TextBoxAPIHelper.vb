''' <summary>
''' Text box operations that the STRING and PRINTER widgets need, in managed code.
''' </summary>
Public NotInheritable Class TextBoxAPIHelper
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The character index at which the 0-based line starts, or -1 past the last line.
    ''' </summary>
    Public Shared Function GetLineIndex(ByVal textBox As TextBoxBase, ByVal line As Integer) As Integer
        If line < 0 OrElse line >= Math.Max(1, textBox.Lines.Length) Then Return -1
        Return textBox.GetFirstCharIndexFromLine(line)
    End Function
End Class
