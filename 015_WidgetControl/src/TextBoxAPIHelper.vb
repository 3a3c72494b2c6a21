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

    ''' <summary>
    ''' The 0-based line that holds the character index. Mono's TextBoxBase counts its lines from 1,
    ''' .NET from 0; the line of index 0 is the base either way.
    ''' </summary>
    Public Shared Function GetLineFromCharIndex(ByVal textBox As TextBoxBase, ByVal index As Integer) As Integer
        Return textBox.GetLineFromCharIndex(index) - textBox.GetLineFromCharIndex(0)
    End Function

    ''' <summary>
    ''' Scrolls the text right (left when negative) by about the given pixels: the caret moves that
    ''' far along its line and the box shows it at its left edge.
    ''' </summary>
    Public Shared Sub ScrollHorizontally(ByVal textBox As TextBoxBase, ByVal pixels As Integer)
        Dim line As Integer = GetLineFromCharIndex(textBox, textBox.SelectionStart)
        Dim lineStart As Integer = textBox.GetFirstCharIndexFromLine(line)
        Dim lineEnd As Integer = lineStart
        If line < textBox.Lines.Length Then lineEnd += textBox.Lines(line).Length
        Dim target As Integer = textBox.SelectionStart + pixels \ CustomDrawing.FontWidth(textBox, textBox.Font)
        ShowAtTopLeft(textBox, lineEnd, Math.Max(lineStart, Math.Min(lineEnd, target)))
    End Sub

    ''' <summary>
    ''' Scrolls the text down (up when negative) by about the given pixels: the caret moves to the
    ''' start of the line that many pixels below its own and the box shows that line at its top.
    ''' </summary>
    Public Shared Sub ScrollVertically(ByVal textBox As TextBoxBase, ByVal pixels As Integer)
        Dim line As Integer = GetLineFromCharIndex(textBox, textBox.SelectionStart) + pixels \ Math.Max(1, CustomDrawing.FontHeight(textBox, textBox.Font))
        line = Math.Max(0, Math.Min(textBox.Lines.Length - 1, line))
        ShowAtTopLeft(textBox, textBox.TextLength, textBox.GetFirstCharIndexFromLine(line))
    End Sub

    ' The caret goes past the target first, so that coming back scrolls the target to the top left.
    Private Shared Sub ShowAtTopLeft(ByVal textBox As TextBoxBase, ByVal beyond As Integer, ByVal target As Integer)
        textBox.Select(beyond, 0)
        textBox.ScrollToCaret()
        textBox.Select(target, 0)
        textBox.ScrollToCaret()
    End Sub
End Class
