''' <summary>
''' The SYSTEM widget driven as the interpreter drives it: attribute records, then the windows,
''' widgets and events they make.
''' </summary>
Public Class SystemWidgetTests
    ''' <summary>
    ''' Builds one attribute record, the name paired with its value wrapped in Param_Value, in the
    ''' form SetAttributes takes in a list.
    ''' </summary>
    Private Shared Function Rec(ByVal name As String, ByVal value As Object) As KeyValuePair(Of String, Param_Value)
        Return New KeyValuePair(Of String, Param_Value)(name, New Param_Value(value))
    End Function

    ''' <summary>
    ''' Each test starts from a new SYSTEM widget added to a new plain object as its parent.
    ''' </summary>
    Private Shared Function NewSystem() As WSystemWidget.WSystemWidget
        Dim sys As New WSystemWidget.WSystemWidget()
        sys.AddToParent(New Object())
        Return sys
    End Function

    ''' <summary>
    ''' The window of the widget the SYSTEM widget's Name selects.
    ''' </summary>
    Private Shared Function WindowOf(ByVal sys As IBPlusBase, ByVal name As String) As WidgetForm
        ' Parent returns the control holding the selected widget, and FindForm climbs from it to
        ' the window; for a top-level widget and its children this is the same WidgetForm.
        sys.Attribute("*NAME") = name
        Return DirectCast(sys.Attribute("Parent"), Control).FindForm()
    End Function

    <Fact>
    Public Sub CreatesWidgetsByNameAndReportsBadCreates()
        Dim sys = NewSystem()
        Dim b As IBPlusBase = sys
        ' Records run in order: *NAME picks a name, *CREATE makes a widget of that type under it,
        ' and later plain records such as LABEL go to that widget. A name with a slash, such as
        ' dlg/ok, puts the widget inside the widget named before the slash.
        sys.SetAttributes = {Rec("*NAME", "dlg"), Rec("*CREATE", "PANEL"),
                             Rec("*NAME", "dlg/ok"), Rec("*CREATE", "PUSHBUTTON"), Rec("LABEL", "Go")}
        Assert.Equal(Errors.ERR_NO_ERROR, WidgetManagement.GetLastError())
        Assert.Equal(New String() {"dlg", "dlg/ok"}, sys.WidgetNames)
        ' dlg/ok was selected last, so Parent is the control holding it, the panel named dlg.
        Assert.Equal("dlg", b.Attribute("Parent").Name)
        Assert.Equal("Go", b.Attribute("LABEL"))

        ' Creating an existing name fails with ERR_WIDGET_EXISTS, and an unknown type fails with
        ' ERR_BPLUS_BADVALUE.
        sys.SetAttributes = {Rec("*NAME", "dlg"), Rec("*CREATE", "PANEL")}
        Assert.Equal(Errors.ERR_WIDGET_EXISTS, WidgetManagement.GetLastError())
        sys.SetAttributes = {Rec("*NAME", "other"), Rec("*CREATE", "NO SUCH TYPE")}
        Assert.Equal(Errors.ERR_BPLUS_BADVALUE, WidgetManagement.GetLastError())

        ' After the failed creates a new widget still gets its own name and records.
        sys.SetAttributes = {Rec("*NAME", "dlg/next"), Rec("*CREATE", "PUSHBUTTON"), Rec("LABEL", "Next")}
        Assert.Equal(Errors.ERR_NO_ERROR, WidgetManagement.GetLastError())
        ' Neither failed create added a widget, so the count is the first two widgets plus
        ' dlg/next.
        Assert.Equal(3, sys.Widgets)
        b.Attribute("*NAME") = "dlg/ok"
        ' Reselecting dlg/ok by name shows that its label survived the later records.
        Assert.Equal("Go", b.Attribute("LABEL"))
    End Sub

    <Fact>
    Public Sub SetsAndReadsAttributesOfTheNamedWidget()
        Dim sys = NewSystem()
        Dim b As IBPlusBase = sys
        sys.SetAttributes = {Rec("*NAME", "attr"), Rec("*CREATE", "PANEL"), Rec("*NAME", "attr/b"), Rec("*CREATE", "PUSHBUTTON")}
        ' Plain records outside a create group go to the widget Name selects.
        sys.SetAttributes = {Rec("*NAME", "attr/b"), Rec("LABEL", "One"), Rec("X", 12)}
        Assert.Equal("One", b.Attribute("LABEL"))
        Assert.Equal(12, b.Attribute("X"))
        b.Attribute("LABEL") = "Two"
        ' Attribute names match regardless of case.
        Assert.Equal("Two", b.Attribute("Label"))
        ' With no *NAME in the list, the record goes to the widget already selected, and an
        ' unknown attribute name fails with ERR_BPLUS_BADATTRIBUTE.
        sys.SetAttributes = {Rec("NO SUCH ATTRIBUTE", 1)}
        Assert.Equal(Errors.ERR_BPLUS_BADATTRIBUTE, WidgetManagement.GetLastError())
        ' The next step starts clean.
        b.Attribute("LABEL") = "Three"
        Assert.Equal(Errors.ERR_NO_ERROR, WidgetManagement.GetLastError())
    End Sub

    <Fact>
    Public Sub LoadsAScreenFile()
        Dim file As String = IO.Path.GetTempFileName()
        ' Each text in the file is written as its length, a colon and the text, as in 8:My Panel.
        ' Each WIDGET line gives the type, the name, and a parent index counting blocks from 0,
        ' with -1 for none. Next comes the position 20 40 that this test reads back, and ::END
        ' closes the block.
        IO.File.WriteAllText(file, vbCrLf & "3" & vbCrLf &
            "WIDGET 5:PANEL 4:Main -1 20 40 300 200 1" & vbCrLf & "5:TITLE 8:My Panel" & vbCrLf & "4::END" & vbCrLf & vbCrLf &
            "WIDGET 6:STRING 4:Text 0 40 60 120 20 1" & vbCrLf & "4::END" & vbCrLf & vbCrLf &
            "WIDGET 10:PUSHBUTTON 2:Go 0 40 100 80 24 1" & vbCrLf & "5:LABEL 5:Start" & vbCrLf & "4::END" & vbCrLf & vbCrLf,
            Text.Encoding.UTF7)
        Dim sys = NewSystem()
        Dim b As IBPlusBase = sys
        ' Loading replaces what existed: the panel named before is gone, leaving only the three
        ' loaded widgets.
        sys.SetAttributes = {Rec("*NAME", "before"), Rec("*CREATE", "PANEL"), Rec("*LOAD", file)}
        IO.File.Delete(file)
        Assert.Equal(Errors.ERR_NO_ERROR, WidgetManagement.GetLastError())
        Assert.Equal(3, sys.Widgets)
        ' Loaded children are named by their path from the parent, as in Main/Text.
        Assert.Equal(New String() {"Main", "Main/Text", "Main/Go"}, sys.WidgetNames)
        Dim form As WidgetForm = WindowOf(b, "Main")
        Assert.Equal("My Panel", form.Title)
        Assert.Equal(New Point(20, 40), form.Location)
        Assert.True(form.Visible)
        b.Attribute("*NAME") = "Main/Go"
        Assert.Equal("Start", b.Attribute("LABEL"))
        ' A child reaches the same window object as its panel.
        Assert.Same(form, WindowOf(b, "Main/Text"))

        ' A widget created after the load is named and reached as created.
        sys.SetAttributes = {Rec("*NAME", "Main/More"), Rec("*CREATE", "PUSHBUTTON"), Rec("LABEL", "More")}
        Assert.Equal(4, sys.Widgets)
        Assert.Equal("More", b.Attribute("LABEL"))
        ' A missing file fails with ERR_BPLUS_BADOCXFILE.
        b.Attribute("*LOAD") = "/no/such/file.scr"
        Assert.Equal(Errors.ERR_BPLUS_BADOCXFILE, WidgetManagement.GetLastError())
    End Sub

    <Fact>
    Public Sub QueuesEventsOfClickedWidgets()
        Dim sys = NewSystem()
        Dim b As IBPlusBase = sys
        ' The name filter admits only ACTIVATED events, and *QUEUE EVENTS turns queuing on.
        sys.SetAttributes = {Rec("*NAME", "ev"), Rec("*CREATE", "PANEL"), Rec("*NAME", "ev/ok"), Rec("*CREATE", "PUSHBUTTON"),
                             Rec("*EVENT NAME FILTER", "ACTIVATED"), Rec("*QUEUE EVENTS", 1)}
        Try
            ' Reading *FLUSHQUEUEDEVENTS discards the events queued so far, so only the clicks are
            ' counted.
            b.Attribute("*FLUSHQUEUEDEVENTS").ToString()
            ' The button's control is named by the widget's full path inside its parent.
            Dim button As Button = b.Attribute("Parent").Controls("ev/ok")
            button.PerformClick()
            button.PerformClick()
            Assert.Equal(2L, sys.QueuedEvents)
            ' QueuedEvent takes the oldest event as a name and event pair; FlushQueuedEvents then
            ' reports the one event left as discarded, and the queue is empty.
            Assert.Equal(New String() {"ev/ok", "ACTIVATED"}, sys.QueuedEvent)
            Assert.Equal(1L, sys.FlushQueuedEvents)
            Assert.Empty(sys.QueuedEvent)
            ' Another widget filter keeps the button's events out.
            sys.SetAttributes = {Rec("*EVENT WIDGET FILTER", "ev")}
            button.PerformClick()
            ' The widget filter "ev" matches only that exact name, not names under it, so the
            ' click on ev/ok is not queued.
            Assert.Equal(0L, sys.QueuedEvents)
        Finally
            ' The filters and queuing are reset in Finally, so a failed assertion still leaves
            ' them off.
            sys.EventNamefilter = String.Empty
            sys.EventWidgetfilter = String.Empty
            sys.QueueEvents = False
        End Try
    End Sub

    <Fact>
    Public Sub WindowAttributesReachTheWindow()
        Dim sys = NewSystem()
        Dim b As IBPlusBase = sys
        sys.SetAttributes = {Rec("*NAME", "win"), Rec("*CREATE", "PANEL")}
        ' Numbers and booleans both serve as flags, and SYSTEM MENU takes a string array.
        sys.SetAttributes = {Rec("*NAME", "win"), Rec("TITLE", "Hello"), Rec("X", 30), Rec("Y", 50), Rec("WIDTH", 250), Rec("HEIGHT", 150),
                             Rec("RESIZABLE", 0), Rec("MOVABLE", 0), Rec("MAXIMIZABLE", 0), Rec("MINIMIZABLE", 1), Rec("CLOSEABLE", True),
                             Rec("SYSTEM MENU", New String() {"One", "Two"})}
        Assert.Equal(Errors.ERR_NO_ERROR, WidgetManagement.GetLastError())
        Dim form As WidgetForm = WindowOf(b, "win")
        Assert.Equal("Hello", form.Text)
        Assert.Equal(New Rectangle(30, 50, 250, 150), form.Bounds)
        ' RESIZABLE 0 gives a fixed single border.
        Assert.Equal(FormBorderStyle.FixedSingle, form.FormBorderStyle)
        Assert.False(form.Movable)
        Assert.False(form.MaximizeBox)
        Assert.True(form.MinimizeBox)
        Assert.True(form.Closeable)
        Assert.Equal(New String() {"One", "Two"}, form.SystemMenu)
        Assert.Equal(2, b.Attribute("SystemMenuCount"))
        ' -1 means no system menu item has been picked yet.
        Assert.Equal(-1, b.Attribute("SystemMenuEvent"))

        ' The user picks the second system menu item, then the close command.
        sys.QueueEvents = True
        Try
            ' Discards the events queued before the messages are sent.
            sys.FlushQueuedEvents.ToString()
            Dim wndProc As MethodInfo = GetType(Form).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance)
            ' &H112 is WM_SYSCOMMAND, sent straight to the form's protected WndProc. A command of
            ' 2 picks the second item, which SystemMenuEvent reports counting from 0 as 1, and
            ' &HF060 is SC_CLOSE.
            wndProc.Invoke(form, {Message.Create(form.Handle, &H112, New IntPtr(2), IntPtr.Zero)})
            wndProc.Invoke(form, {Message.Create(form.Handle, &H112, New IntPtr(&HF060), IntPtr.Zero)})
            Assert.Equal(1, b.Attribute("SystemMenuEvent"))
            Assert.Equal(New String() {"win", "SYSTEM MENU"}, sys.QueuedEvent)
            ' The events come out in the order the messages were sent.
            Assert.Equal(New String() {"win", "CLOSE"}, sys.QueuedEvent)
        Finally
            sys.QueueEvents = False
        End Try

        b.Attribute("VISIBLE") = False
        Assert.False(form.Visible)
    End Sub

    <Fact>
    Public Sub RealArraysReachAGraph()
        Dim sys = NewSystem()
        Dim b As IBPlusBase = sys
        ' XDATA given as Double and RYDATA given as Single both read back as Single arrays, RYDATA
        ' through YDATA.
        sys.SetAttributes = {Rec("*NAME", "graph"), Rec("*CREATE", "XY GRAPH"),
                             Rec("XDATA", New Double() {1.5, 2.5}), Rec("RYDATA", New Single() {3.5F, 4.5F})}
        Assert.Equal(Errors.ERR_NO_ERROR, WidgetManagement.GetLastError())
        Assert.Equal(New Single() {1.5F, 2.5F}, b.Attribute("XDATA"))
        Assert.Equal(New Single() {3.5F, 4.5F}, b.Attribute("YDATA"))
    End Sub

    <Fact>
    Public Sub AComplexValueShowsAsItsText()
        Dim sys = NewSystem()
        Dim b As IBPlusBase = sys
        sys.SetAttributes = {Rec("*NAME", "link"), Rec("*CREATE", "LINKLABEL"), Rec("VALUE", New Complex_Number(1.5, -2))}
        Assert.Equal(Errors.ERR_NO_ERROR, WidgetManagement.GetLastError())
        ' The text is the real and imaginary parts, each formatted with "F" and joined by a space;
        ' the expected text is built the same way, so it matches under the current culture.
        Assert.Equal(1.5.ToString("F") & " " & (-2.0).ToString("F"), b.Attribute("VALUE"))
    End Sub

    <Fact>
    Public Sub LoadKeepsSavedValues()
        Dim file As String = IO.Path.GetTempFileName()
        ' ITEMS gives a count, 3, followed by that many length-prefixed items; SELECTION 1:1 holds
        ' the text "1".
        IO.File.WriteAllText(file, vbCrLf & "3" & vbCrLf &
            "WIDGET 5:PANEL 4:Form -1 20 40 300 200 1" & vbCrLf & "4::END" & vbCrLf & vbCrLf &
            "WIDGET 6:STRING 4:Text 0 40 60 120 20 1" & vbCrLf & "5:VALUE 11:hello world" & vbCrLf & "4::END" & vbCrLf & vbCrLf &
            "WIDGET 4:LIST 4:List 0 40 100 120 80 1" & vbCrLf & "5:ITEMS 3 3:one 3:two 5:three" & vbCrLf & "9:SELECTION 1:1" & vbCrLf &
            "4::END" & vbCrLf & vbCrLf, Text.Encoding.UTF7)
        Dim sys = NewSystem()
        Dim b As IBPlusBase = sys
        ' A *LOAD needs no earlier *NAME or *CREATE.
        sys.SetAttributes = {Rec("*LOAD", file)}
        IO.File.Delete(file)
        b.Attribute("*NAME") = "Form/Text"
        Assert.Equal("hello world", b.Attribute("VALUE").ToString())
        b.Attribute("*NAME") = "Form/List"
        ' The saved selection reads back through the value's n member as 1.
        Assert.Equal(1, b.Attribute("SELECTION").n)
    End Sub

    <Fact>
    Public Sub LoadGoesPastABadDefinitionAndReportsABadValue()
        Dim file As String = IO.Path.GetTempFileName()
        ' The first block has an unknown type, so Main is block 1, and the button's parent index 1
        ' counts the skipped block. The STATES value "two" lacks the length prefix that the other
        ' texts have.
        IO.File.WriteAllText(file, vbCrLf & "3" & vbCrLf &
            "WIDGET 7:NO SUCH 3:Odd -1 0 0 100 100 1" & vbCrLf & "4::END" & vbCrLf & vbCrLf &
            "WIDGET 5:PANEL 4:Main -1 20 40 300 200 1" & vbCrLf & "4::END" & vbCrLf & vbCrLf &
            "WIDGET 10:PUSHBUTTON 2:Go 1 40 100 80 24 1" & vbCrLf & "6:STATES two" & vbCrLf & "4::END" & vbCrLf & vbCrLf,
            Text.Encoding.UTF7)
        Dim sys = NewSystem()
        sys.SetAttributes = {Rec("*LOAD", file)}
        IO.File.Delete(file)
        ' The button's parent index still names the panel after the bad block; its bad value is reported.
        Assert.Equal(New String() {"Main", "Main/Go"}, sys.WidgetNames)
        ' The bad value is reported once the load ends, and both good widgets were still made.
        Assert.Equal(Errors.ERR_BPLUS_BADOCXFILE, WidgetManagement.GetLastError())
    End Sub

    <Fact>
    Public Sub ClosingALevel0WindowKeepsIt()
        Dim sys = NewSystem()
        Dim b As IBPlusBase = sys
        sys.SetAttributes = {Rec("*NAME", "shut"), Rec("*CREATE", "PANEL"), Rec("CLOSEABLE", 1), Rec("*QUEUE EVENTS", 1)}
        Try
            sys.FlushQueuedEvents.ToString()
            Dim form As WidgetForm = WindowOf(b, "shut")
            ' Closing a closeable window only queues CLOSE, and the window stays shown.
            form.Close()
            Assert.True(form.Visible)
            Assert.Equal(New String() {"shut", "CLOSE"}, sys.QueuedEvent)
            b.Attribute("CLOSEABLE") = False
            ' When the window is not closeable, it still stays and nothing is queued.
            form.Close()
            Assert.True(form.Visible)
            Assert.Equal(0L, sys.QueuedEvents)
        Finally
            sys.QueueEvents = False
        End Try
    End Sub

    <Fact>
    Public Sub CloseNamesTheWindowsWidget()
        Dim sys = NewSystem()
        Dim b As IBPlusBase = sys
        sys.SetAttributes = {Rec("*NAME", "B"), Rec("*CREATE", "PANEL"), Rec("CLOSEABLE", 1),
                             Rec("*NAME", "B/Ok"), Rec("*CREATE", "PUSHBUTTON"), Rec("*QUEUE EVENTS", 1)}
        Try
            sys.FlushQueuedEvents.ToString()
            Dim form As WidgetForm = WindowOf(b, "B/Ok")
            Dim wndProc As MethodInfo = GetType(Form).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance)
            ' The close command is sent to the window found through B/Ok, yet the event carries B,
            ' the widget that owns the window, and it is the only event queued.
            wndProc.Invoke(form, {Message.Create(form.Handle, &H112, New IntPtr(&HF060), IntPtr.Zero)})
            Assert.Equal(New String() {"B", "CLOSE"}, sys.QueuedEvent)
            Assert.Equal(0L, sys.QueuedEvents)
        Finally
            sys.QueueEvents = False
        End Try
    End Sub

    <Fact>
    Public Sub ChosenMenuItemsQueueActivated()
        Dim sys = NewSystem()
        Dim b As IBPlusBase = sys
        sys.SetAttributes = {Rec("*NAME", "menus"), Rec("*CREATE", "PANEL"), Rec("*NAME", "menus/File"), Rec("*CREATE", "PULLDOWN MENU"),
                             Rec("*NAME", "menus/File/Open"), Rec("*CREATE", "MENU BUTTON"),
                             Rec("*NAME", "menus/File/Wrap"), Rec("*CREATE", "MENU TOGGLE"), Rec("*QUEUE EVENTS", 1)}
        Try
            sys.FlushQueuedEvents.ToString()
            b.Attribute("*NAME") = "menus/File"
            ' The menu's items appear in creation order, Open then Wrap.
            Dim items As ToolStripItemCollection = b.Attribute("DropDownItems")
            items(0).PerformClick()
            items(1).PerformClick()
            Assert.Equal(New String() {"menus/File/Open", "ACTIVATED"}, sys.QueuedEvent)
            Assert.Equal(New String() {"menus/File/Wrap", "ACTIVATED"}, sys.QueuedEvent)
            b.Attribute("*NAME") = "menus/File/Wrap"
            ' Choosing the toggle turns its VALUE on.
            Assert.Equal(True, b.Attribute("VALUE"))
        Finally
            sys.QueueEvents = False
        End Try
    End Sub
End Class
