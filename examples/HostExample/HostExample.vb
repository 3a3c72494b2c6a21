''' <summary>
''' Does the BASIC interpreter's part, and no more: it creates the SYSTEM widget, hands it the host
''' object, sends it attribute records that create a panel holding a string and a button, and
''' prints the events that the user's clicks queue, until it is stopped (Ctrl+C).
''' </summary>
Module HostExample
    Private sys As WSystemWidget.WSystemWidget

    ''' <summary>
    ''' One attribute record, as the interpreter sends them.
    ''' </summary>
    Private Function Rec(ByVal name As String, ByVal value As Object) As KeyValuePair(Of String, Param_Value)
        Return New KeyValuePair(Of String, Param_Value)(name, New Param_Value(value))
    End Function

    Sub Main()
        ' "HostExample dialogs" does the part for the dialog statements instead.
        If Array.IndexOf(Environment.GetCommandLineArgs(), "dialogs") > 0 Then Dialogs.Run() : Return
        sys = New WSystemWidget.WSystemWidget()
        sys.AddToParent(New Object())   ' the interpreter passes its own host object

        sys.SetAttributes = {
            Rec("*NAME", "Main"), Rec("*CREATE", "PANEL"),
            Rec("TITLE", "Host example"), Rec("X", 40), Rec("Y", 40), Rec("WIDTH", 320), Rec("HEIGHT", 180),
            Rec("*NAME", "Main/Name"), Rec("*CREATE", "STRING"),
            Rec("X", 20), Rec("Y", 20), Rec("WIDTH", 260), Rec("HEIGHT", 24), Rec("VALUE", "Type here"),
            Rec("*NAME", "Main/OK"), Rec("*CREATE", "PUSHBUTTON"),
            Rec("X", 20), Rec("Y", 70), Rec("WIDTH", 100), Rec("HEIGHT", 30), Rec("LABEL", "OK"),
            Rec("*EVENT NAME FILTER", "ACTIVATED,DONE"), Rec("*QUEUE EVENTS", 1)}
        Console.WriteLine("Created: " & String.Join(", ", sys.WidgetNames) & " (" & WidgetManagement.GetLastError().ToString() & ")")

        ' The interpreter polls the queue between statements; a timer does it here.
        Dim poll As New Timer With {.Interval = 100}
        AddHandler poll.Tick, AddressOf PrintEvents
        poll.Start()
        Application.Run(WidgetManagement.GetClientWindow())
    End Sub

    Private Sub PrintEvents(ByVal sender As Object, ByVal e As EventArgs)
        While sys.QueuedEvents > 0
            Dim ev As String() = sys.QueuedEvent
            Console.WriteLine(ev(0) & ": " & ev(1))
        End While
    End Sub
End Module
