''' <summary>
''' The run-time side shared by every widget: the registry of created widgets, the windows of
''' level-0 widgets, the last error, fonts from a "W BY H[,FLAGS]" spec and the event queue that
''' the SYSTEM widget reads.
''' </summary>
Public Module WidgetManagement
    Public Const EVENT_CLOSE As Short = 1
    Public Const EVENT_SYSTEM_MENU As Short = 2

    Private ReadOnly s_lock As New Object
    Private s_lastError As Errors = Errors.ERR_NO_ERROR
    Private ReadOnly s_widgets As New Dictionary(Of Short, IWidget)
    Private ReadOnly s_widgetNames As New Dictionary(Of IWidget, String)
    Private ReadOnly s_namedIDs As New Dictionary(Of String, Short)(StringComparer.OrdinalIgnoreCase)
    Private s_widgetTypes As Dictionary(Of String, Type)
    Private ReadOnly s_fontSpecs As New Dictionary(Of IntPtr, String)
    Private s_nextFont As Integer = 0
    Private s_clientWindow As WidgetClientWindow
    Private ReadOnly s_events As New Queue(Of String())

    ''' <summary>
    ''' Whether a widget shows its help topic on F1, and on a right click.
    ''' </summary>
    Public Property ShowContextHelpOnF1 As Boolean = True
    Public Property ShowContextHelpOnRightClick As Boolean = False
    ''' <summary>
    ''' Set while the widgets are being torn down; widgets then log no events.
    ''' </summary>
    Public Property InDescructon As Boolean = False

#Region "Errors"
    ''' <summary>
    ''' Records the error of the current step; ERR_NO_ERROR clears it.
    ''' </summary>
    Public Sub Report_Error(ByVal err As Errors)
        s_lastError = err
    End Sub

    Public Function GetLastError() As Errors
        Return s_lastError
    End Function
#End Region

#Region "Registry"
    Public Function GetWidgetID(ByVal widg As IWidget) As Short
        If widg Is Nothing Then Return 0
        Return widg.ID
    End Function

    ''' <summary>
    ''' Registers a created widget under its full name, its runtime ID and the ID of the SYSTEM
    ''' widget that made it.
    ''' </summary>
    Public Sub AddNamedWidget(ByVal name As String, ByVal id As Short, ByVal widg As IWidget, ByVal sysID As Short)
        SyncLock s_lock
            s_widgets(id) = widg
            s_widgetNames(widg) = name
            s_namedIDs(sysID.ToString() & ":" & name) = id
        End SyncLock
    End Sub

    ''' <summary>
    ''' The runtime ID of the widget a SYSTEM widget registered under name, or 0.
    ''' </summary>
    Public Function GetNamedWidgetID(ByVal name As String, ByVal sysID As Short) As Short
        Dim id As Short = 0
        SyncLock s_lock
            s_namedIDs.TryGetValue(sysID.ToString() & ":" & name, id)
        End SyncLock
        Return id
    End Function

    ''' <summary>
    ''' The widget class whose Shared WidgetName is typeName, from the *.widget assemblies beside
    ''' the program and those already loaded; Nothing when there is none.
    ''' </summary>
    Public Function GetWidgetType(ByVal typeName As String) As Type
        SyncLock s_lock
            If s_widgetTypes Is Nothing Then
                s_widgetTypes = New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
                For Each dll As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.widget.dll")
                    Try
                        Assembly.LoadFrom(dll)
                    Catch ex As Exception
                    End Try
                Next
                For Each asm As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                    For Each t As Type In LoadableTypes(asm)
                        If t.IsClass AndAlso Not t.IsAbstract AndAlso GetType(IWidget).IsAssignableFrom(t) Then
                            Dim prop As PropertyInfo = t.GetProperty("WidgetName", BindingFlags.Public Or BindingFlags.Static)
                            If prop IsNot Nothing Then
                                Dim widgetName As String = TryCast(prop.GetValue(Nothing, Nothing), String)
                                If Not String.IsNullOrEmpty(widgetName) AndAlso Not s_widgetTypes.ContainsKey(widgetName) Then s_widgetTypes.Add(widgetName, t)
                            End If
                        End If
                    Next
                Next
            End If
            Dim found As Type = Nothing
            If typeName IsNot Nothing Then s_widgetTypes.TryGetValue(typeName.Trim(), found)
            Return found
        End SyncLock
    End Function

    Private Function LoadableTypes(ByVal asm As Assembly) As Type()
        Try
            Return asm.GetTypes()
        Catch ex As ReflectionTypeLoadException
            Dim found As New List(Of Type)
            For Each t As Type In ex.Types
                If t IsNot Nothing Then found.Add(t)
            Next
            Return found.ToArray()
        Catch ex As Exception
            Return New Type() {}
        End Try
    End Function

    ''' <summary>
    ''' True when the class named (as ICustomTypeDescriptor.GetClassName gives it) is a menu item
    ''' widget, one that lives in a menu strip rather than in a window.
    ''' </summary>
    Public Function IsMenuItemType(ByVal className As String) As Boolean
        If String.IsNullOrEmpty(className) Then Return False
        For Each asm As Assembly In AppDomain.CurrentDomain.GetAssemblies()
            Dim t As Type = asm.GetType(className, False, True)
            If t IsNot Nothing Then Return GetType(ToolStripItem).IsAssignableFrom(t)
        Next
        Return False
    End Function

    ''' <summary>
    ''' Gives a new widget the system font before its attributes are set.
    ''' </summary>
    Public Sub Init_Object(ByVal obj As Object)
        Dim sysFont As Font = GetSystemFont()
        If sysFont IsNot Nothing AndAlso TypeOf obj Is Control AndAlso WidgetSharedLibrary.HasAttribute(obj, "Font") Then
            WidgetSharedLibrary.Attribute(obj, "Font") = sysFont
        End If
    End Sub

    Public Sub InitializeWidget(ByVal widg As IWidget)
        If widg IsNot Nothing Then widg.Initialize()
    End Sub

    Public Function GetSystemFont() As Font
        Return SystemFonts.DefaultFont
    End Function

    ''' <summary>
    ''' Applies one attribute record to the widget whose runtime ID the record carries, converting
    ''' the value to the attribute's type.
    ''' </summary>
    Public Sub SysSetBPlusAttribute(ByVal name As String, ByVal value As Param_Value)
        Dim widg As IWidget = Nothing
        SyncLock s_lock
            s_widgets.TryGetValue(value.wid, widg)
        End SyncLock
        If widg Is Nothing Then
            Report_Error(Errors.ERR_BPLUS_BADWIDGET)
            Return
        End If
        Dim target As Type = WidgetSharedLibrary.AttributeType(widg, name)
        If target Is Nothing Then
            Report_Error(Errors.ERR_BPLUS_BADATTRIBUTE)
            Return
        End If
        Try
            WidgetSharedLibrary.Attribute(widg, name) = ConvertParam(value, target)
        Catch ex As Exception
            Report_Error(Errors.ERR_BPLUS_BADVALUE)
        End Try
    End Sub

    Private Function ConvertParam(ByVal value As Param_Value, ByVal target As Type) As Object
        Dim t As Type = value.type
        Dim isText As Boolean = t Is GetType(String)
        Dim isArray As Boolean = t IsNot Nothing AndAlso t.IsArray
        If target Is GetType(Object) Then
            If isText Then Return value.s
            If isArray Then Return value.a
            Return value.FloatValue
        ElseIf target Is GetType(String) Then
            If isText Then Return value.s
            If t Is GetType(Complex_Number) Then
                Dim text As String = String.Empty
                WidgetSharedLibrary.FormatComplex(value.c, text)
                Return text
            End If
            Return value.FloatValue.ToString()
        ElseIf target Is GetType(Boolean) Then
            Return value.FloatValue <> 0 OrElse (t Is GetType(Boolean) AndAlso value.intg <> 0)
        ElseIf target Is GetType(Color) Then
            Return get_pen_color(value.IntegerValue)
        ElseIf target.IsEnum Then
            If isText Then Return [Enum].Parse(target, value.s.Replace(" ", ""), True)
            Return [Enum].ToObject(target, value.IntegerValue)
        ElseIf target Is GetType(Font) Then
            If value.f IsNot Nothing Then Return value.f
            Dim h As IntPtr = IntPtr.Zero
            Return WidgetCreateFont(value.s, h)
        ElseIf target Is GetType(Complex_Number) Then
            If t Is GetType(Complex_Number) Then Return value.c
            Return New Complex_Number(value.FloatValue, 0)
        ElseIf target Is GetType(String()) Then
            If isArray Then Return ConvertElements(value.a, target)
            Return New String() {value.s}
        ElseIf target Is GetType(Integer()) OrElse target Is GetType(Double()) OrElse target Is GetType(Single()) OrElse target Is GetType(NumberOrString()) Then
            Return ConvertElements(value.a, target)
        ElseIf target Is GetType(NumberOrString) Then
            If isText Then Return New NumberOrString(value.s)
            Return New NumberOrString(value.FloatValue)
        ElseIf target Is GetType(Number) Then
            If isText Then Return New Number(value.s)
            Return New Number(value.FloatValue)
        ElseIf target Is GetType(StringOrStringArray) Then
            If isArray Then Return New StringOrStringArray(ConvertParam(value, GetType(String())))
            Return New StringOrStringArray(ConvertParam(value, GetType(String)))
        ElseIf target Is GetType(IntegerOrIntegerArray) Then
            If isArray Then Return New IntegerOrIntegerArray With {.a = ConvertParam(value, GetType(Integer())), .t = GetType(Integer())}
            Return New IntegerOrIntegerArray With {.n = value.IntegerValue, .t = GetType(Integer)}
        ElseIf target Is GetType(Double) OrElse target Is GetType(Single) Then
            Return Convert.ChangeType(value.FloatValue, target)
        End If
        ' The integer types.
        Return Convert.ChangeType(Math.Round(value.FloatValue), target)
    End Function

    ''' <summary>
    ''' The elements of an array record, each converted to the element type of the target array.
    ''' </summary>
    Private Function ConvertElements(ByVal a As Array, ByVal target As Type) As Array
        Dim result As Array = Array.CreateInstance(target.GetElementType(), a.Length)
        For i As Integer = 0 To a.Length - 1
            Dim o As Object = a.GetValue(i)
            If target Is GetType(String()) Then
                result.SetValue(o.ToString(), i)
            ElseIf target Is GetType(Integer()) Then
                result.SetValue(CInt(o), i)
            ElseIf target Is GetType(Single()) Then
                result.SetValue(CSng(o), i)
            ElseIf target Is GetType(NumberOrString()) Then
                result.SetValue(New NumberOrString(o), i)
            Else
                result.SetValue(CDbl(o), i)
            End If
        Next
        Return result
    End Function
#End Region

#Region "Windows"
    ''' <summary>
    ''' The client rectangle of the window that holds the level-0 widgets; empty until it exists.
    ''' </summary>
    Public ReadOnly Property ClientRectangle As Rectangle
        Get
            If s_clientWindow Is Nothing Then Return Rectangle.Empty
            Return s_clientWindow.ClientRectangle
        End Get
    End Property

    ''' <summary>
    ''' The borderless window laid over the interpreter's screen that holds every level-0 widget's
    ''' window. It is made on first use.
    ''' </summary>
    Public Function GetClientWindow() As WidgetClientWindow
        If s_clientWindow Is Nothing OrElse s_clientWindow.IsDisposed Then
            s_clientWindow = New WidgetClientWindow()
            s_clientWindow.FormBorderStyle = FormBorderStyle.None
            s_clientWindow.ShowInTaskbar = False
            s_clientWindow.StartPosition = FormStartPosition.Manual
            s_clientWindow.Bounds = Screen.PrimaryScreen.WorkingArea
        End If
        Return s_clientWindow
    End Function

    ''' <summary>
    ''' A hidden window for the level-0 widget with the given runtime ID, inside the client window.
    ''' </summary>
    Public Function SysCreateDialog(ByVal id As Short) As ContainedForm
        Dim form As New ContainedForm()
        form.Name = "Dialog" & id.ToString()
        form.Visible = False
        GetClientWindow().Controls.Add(form)
        AddHandler form.SystemMenuClicked, AddressOf SystemMenuEvent
        Return form
    End Function

    Private Sub SystemMenuEvent(ByVal widg As IWidget)
        BPW_log_event(widg, EVENT_SYSTEM_MENU, "SYSTEM MENU")
    End Sub

    ''' <summary>
    ''' Shows or hides the window of a level-0 widget (the client window too, for a contained one).
    ''' </summary>
    Public Sub ShowDialog(ByVal form As Form, ByVal visible As Boolean)
        If form Is Nothing Then Return
        If form.InvokeRequired Then
            form.Invoke(New Action(Of Form, Boolean)(AddressOf ShowDialog), form, visible)
            Return
        End If
        Dim cw As WidgetClientWindow = Nothing
        If visible AndAlso TypeOf form Is ContainedForm Then
            cw = GetClientWindow()
            If form.Parent Is Nothing Then cw.Controls.Add(form)
        End If
        form.Visible = visible
        ' The form is shown first: Mono leaves a contained form unpainted when its window was made
        ' before the client window was first shown and the form is shown only after that.
        If cw IsNot Nothing AndAlso Not cw.Visible Then cw.Show()
        If visible Then form.BringToFront()
    End Sub

    ''' <summary>
    ''' The close command of a widget's window: the window stays and the caller gets a CLOSE event
    ''' of the window's level-0 widget, the widget on the form itself.
    ''' </summary>
    Public Sub SystemCloseEvent(ByVal form As WidgetForm)
        Dim widg As Object = Nothing
        For Each c As Control In form.Controls
            If widg Is Nothing AndAlso TypeOf c Is IWidget Then widg = c
        Next
        If widg Is Nothing AndAlso form.Controls.Count > 0 Then widg = form.Controls(0)
        BPW_log_event(widg, EVENT_CLOSE, "CLOSE")
    End Sub

    ''' <summary>
    ''' The interpreter's own window is not part of this repository, so there is no window to hand
    ''' the focus or a click back to: these three do nothing here.
    ''' </summary>
    Public Sub BPW_FocusHTBasicWindow()
    End Sub

    Public Sub SetHTBForegroundWindow()
    End Sub

    Public Sub PassMouseThrough(ByVal x As Integer, ByVal y As Integer)
    End Sub
#End Region

#Region "Pens and fonts"
    Public Function get_pen_color(ByVal pen As Integer) As Color
        Return WidgetSharedLibrary.ScreenBuilderGetColor(((pen Mod 256) + 256) Mod 256)
    End Function

    ''' <summary>
    ''' The spec of the font made under the handle, or an empty string when none was made.
    ''' </summary>
    Public Function WidgetGetFontSpec(ByVal hFont As IntPtr) As String
        Dim spec As String = Nothing
        SyncLock s_lock
            s_fontSpecs.TryGetValue(hFont, spec)
        End SyncLock
        If spec Is Nothing Then Return String.Empty
        Return spec
    End Function

    ''' <summary>
    ''' A fixed-pitch font from a spec "W BY H[,FLAGS]": H pixels high, FLAGS any of UNDERLINE,
    ''' ITALIC, BOLD and KATAKANA. The spec is kept under hFont, which gets a new handle when it
    ''' has none. A bad spec reports ERR_BPLUS_BADVALUE and gives Nothing.
    ''' </summary>
    Public Function WidgetCreateFont(ByVal spec As String, ByRef hFont As IntPtr) As Font
        If spec Is Nothing Then spec = String.Empty
        Dim text As String = spec.Trim().ToUpperInvariant()
        Dim flags As String = String.Empty
        Dim comma As Integer = text.IndexOf(","c)
        If comma >= 0 Then
            flags = text.Substring(comma + 1)
            text = text.Substring(0, comma)
        End If
        Dim parts() As String = text.Split(New String() {" BY "}, StringSplitOptions.None)
        Dim width, height As Integer
        If parts.Length <> 2 OrElse Not Integer.TryParse(parts(0), width) OrElse Not Integer.TryParse(parts(1), height) OrElse height <= 0 Then
            Report_Error(Errors.ERR_BPLUS_BADVALUE)
            Return Nothing
        End If
        Dim style As FontStyle = FontStyle.Regular
        If flags.Contains("BOLD") Then style = style Or FontStyle.Bold
        If flags.Contains("ITALIC") Then style = style Or FontStyle.Italic
        If flags.Contains("UNDERLINE") Then style = style Or FontStyle.Underline
        Dim charSet As Byte = 0
        If flags.Contains("KATAKANA") Then charSet = 128
        SyncLock s_lock
            If hFont = IntPtr.Zero Then
                s_nextFont += 1
                hFont = New IntPtr(s_nextFont)
            End If
            s_fontSpecs(hFont) = spec.Trim()
        End SyncLock
        Return New Font(FontFamily.GenericMonospace, height, style, GraphicsUnit.Pixel, charSet)
    End Function
#End Region

#Region "Events"
    Public Property SysQueueEvents As Boolean
    ''' <summary>
    ''' Comma-separated names; when not empty, only events of these names, or from widgets of these
    ''' names, are queued.
    ''' </summary>
    Public Property SysEventNamefilter As String = String.Empty
    Public Property SysEventWidgetfilter As String = String.Empty

    Public ReadOnly Property SysQueuedEvents As Long
        Get
            SyncLock s_events
                Return s_events.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Takes the oldest queued event: {widget name, event name}; an empty array when none waits.
    ''' </summary>
    Public Function SysQueuedEvent() As String()
        SyncLock s_events
            If s_events.Count = 0 Then Return New String() {}
            Return s_events.Dequeue()
        End SyncLock
    End Function

    ''' <summary>
    ''' Empties the queue and gives the number of events dropped.
    ''' </summary>
    Public ReadOnly Property SysFlushQueuedEvents As Long
        Get
            SyncLock s_events
                Dim count As Long = s_events.Count
                s_events.Clear()
                Return count
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Queues an event of a widget while event queuing is on and the filters let it through.
    ''' </summary>
    Public Sub BPW_log_event(ByVal widg As Object, ByVal eventNum As Short, ByVal eventName As String)
        If Not SysQueueEvents OrElse widg Is Nothing Then Return
        Dim widgetName As String = Nothing
        SyncLock s_lock
            If TypeOf widg Is IWidget Then s_widgetNames.TryGetValue(DirectCast(widg, IWidget), widgetName)
        End SyncLock
        If widgetName Is Nothing Then
            If TypeOf widg Is Control Then
                widgetName = DirectCast(widg, Control).Name
            ElseIf TypeOf widg Is ToolStripItem Then
                widgetName = DirectCast(widg, ToolStripItem).Name
            Else
                widgetName = String.Empty
            End If
        End If
        If Not PassesFilter(SysEventNamefilter, eventName) OrElse Not PassesFilter(SysEventWidgetfilter, widgetName) Then Return
        SyncLock s_events
            s_events.Enqueue(New String() {widgetName, eventName})
        End SyncLock
    End Sub

    Private Function PassesFilter(ByVal filter As String, ByVal name As String) As Boolean
        If String.IsNullOrWhiteSpace(filter) Then Return True
        For Each part As String In filter.Split(","c)
            If String.Equals(part.Trim(), name, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function
#End Region
End Module
