''' <summary>
''' Settings the widgets read from the program's configuration file (appSettings).
''' </summary>
Public NotInheritable Class Configuration
    ''' <summary>
    ''' Pens used when the configuration names none: GraphTrace1 to GraphTrace8 take pens 2 to 9.
    ''' </summary>
    Private Shared ReadOnly s_defaultPens As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    Shared Sub New()
        For i As Integer = 1 To 8
            s_defaultPens.Add("GraphTrace" & i, i + 1)
        Next
    End Sub

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The pen number of a logical pen, from appSettings or the defaults above, taken modulo
    ''' maxPens. An unknown name gives pen 0.
    ''' </summary>
    Public Shared Function LogicalPen(ByVal name As String, ByVal maxPens As Integer) As Integer
        Dim pen As Integer = 0
        Dim setting As String = System.Configuration.ConfigurationManager.AppSettings(name)
        If setting Is Nothing OrElse Not Integer.TryParse(setting, pen) Then
            If Not s_defaultPens.TryGetValue(name, pen) Then pen = 0
        End If
        If maxPens > 0 Then pen = ((pen Mod maxPens) + maxPens) Mod maxPens
        Return pen
    End Function
End Class
