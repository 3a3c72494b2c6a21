' Saves and restores a designer screen layout as a line-based text format. Save, SaveAs and
' PerformFlush collect the host's components and number every widget in widgetIDs, so that a
' parent can be written as a list index. WriteObject then emits, for each widget, a WIDGET line
' (type, name, parent index, position, size, visibility), then property lines from WriteProperty,
' then an END marker. PerformLoad creates the root design form and calls ReadFile. ReadFile sends
' WIDGET lines to ProcessWidget and the following lines to ProcessAttributes, and appends each
' finished widget to widgets so later parent indexes resolve against it. Strings and array items
' carry a "len:" prefix, and the shared reader sr lets the array parsers pull continuation lines.
Imports System
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.ComponentModel.Design.Serialization
Imports System.CodeDom
Imports System.Globalization
Imports System.Reflection
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Windows.Forms
Imports System.Windows.Forms.Design
Imports WidgetControl
Imports WPullDownMenu
''' <summary>
''' The WidgetLoader class provides the actual functionality of the serialization/deserialization process
''' It is used by the designer framework to populate or build
''' controls while in the design view.
''' </summary>
''' <remarks></remarks>
Public Class WidgetLoader
    Inherits BasicDesignerLoader


    ''' <summary>
    ''' Creates a loader with no file. fileName stays Nothing, so PerformLoad builds only the empty
    ''' design form and names it BaseForm. widgetTypes replaces the field's case-insensitive
    ''' dictionary, so type lookups in ProcessWidget follow whatever comparer the caller's
    ''' dictionary uses.
    ''' </summary>
    Public Sub New(ByVal hSurface As HostSurface, ByVal widgetTypes As Dictionary(Of String, System.Type))
        MyBase.New()
        surface = hSurface
        m_types = widgetTypes
    End Sub

    ''' <summary>
    ''' Sets dirty so the next Save, SaveAs or PerformFlush serializes the model instead of
    ''' returning early. Every assignment to dirty in this class sets it to True.
    ''' </summary>
    Public Sub Polute()
        dirty = True
    End Sub


    ''' <summary>
    ''' Creates a loader that PerformLoad fills from fileName. Only Nothing is rejected. An empty
    ''' string passes this check and makes PerformLoad skip reading, exactly as the file-less
    ''' constructor does.
    ''' </summary>
    Public Sub New(ByVal fileName As String, ByVal hSurface As HostSurface, ByVal widgetTypes As Dictionary(Of String, System.Type))
        MyBase.New()
        surface = hSurface
        If fileName Is Nothing Then
            Throw New ArgumentNullException("fileName")
        End If
        Me.fileName = fileName
        ' Save writes to the surface's ProjectFileName, so the opened file is that name too.
        surface.ProjectFileName = fileName
        m_types = widgetTypes
    End Sub

    ''' <summary>
    ''' Save the current model to the project file,
    ''' asking for a file name when none is set yet.
    ''' </summary>
    ''' <remarks>The model is not saved when it is not dirty. Returns False when the file name
    ''' dialog is cancelled.</remarks>
    Public Function Save() As Boolean
        If Not dirty Then
            Return True
        End If
        ' The root component is kept so the writing loop below can skip the design form itself;
        ' only the components placed on it are serialized.
        Dim designerHost As IDesignerHost = CType(host.GetService(GetType(IDesignerHost)), IDesignerHost)
        root = designerHost.RootComponent
        ' Used purely as a visited set: the string values are never read, and the keys stop a
        ' component from being written twice.
        Dim names As New Dictionary(Of IComponent, String)(designerHost.Container.Components.Count)
        Dim manager As IDesignerSerializationManager = CType(host.GetService(GetType(IDesignerSerializationManager)), IDesignerSerializationManager)
        Dim builder As New StringBuilder

        ' widgetIDs is rebuilt before writing because WriteObject records each widget's parent as
        ' its index in this list. Both this loop and the writing loop walk Components in the same
        ' order, and a CustomMenuStrip expands into its items in both. That keeps an index here in
        ' step with the position of the WIDGET line that WriteObject emits.
        widgetIDs.Clear()
        For Each comp As Component In designerHost.Container.Components
            ' The type comparison is exact, so only a CustomMenuStrip itself is expanded into its
            ' items. Every item is cast to IWidget as the loop runs.
            If comp.GetType() Is GetType(CustomMenuStrip) Then
                For Each wid As WidgetControl.IWidget In CType(comp, CustomMenuStrip).Items
                    widgetIDs.Add(wid)
                Next
            Else
                Dim nWid As WidgetControl.IWidget = TryCast(comp, WidgetControl.IWidget)
                If nWid IsNot Nothing Then
                    widgetIDs.Add(nWid)
                End If
            End If

        Next

        ' Header: an empty line, then the widget count. ReadFile skips empty lines and any line
        ' outside a widget block that does not start with WIDGET, so the count is not used when
        ' reading.
        builder.AppendLine("")
        builder.AppendLine(widgetIDs.Count.ToString(CultureInfo.InvariantCulture))
        For Each comp As IComponent In designerHost.Container.Components
            If comp IsNot root AndAlso Not names.ContainsKey(comp) Then
                names.Add(comp, "")
                WriteObject(builder, comp)
            End If
        Next

        currentFile = builder.ToString()
        ' With no project file name yet, the user picks one. The name is stored on the surface, so
        ' later Save calls write straight to it without asking.
        If String.IsNullOrEmpty(surface.ProjectFileName) Then
            ' Ask if they want to save the file
            Dim dialog As New SaveFileDialog
            ' DefaultExt is appended when the user types a name without an extension.
            dialog.DefaultExt = ".scr"
            dialog.Filter = "Screen Builder Files|*.scr"
            If dialog.ShowDialog() = DialogResult.OK Then
                surface.ProjectFileName = dialog.FileName
                ' UTF7 matches the encoding ReadFile opens files with; the two must agree for text
                ' to round-trip. Append is False, so the file is overwritten.
                Using writer As TextWriter = New StreamWriter(dialog.FileName, False, System.Text.Encoding.UTF7)
                    writer.Write(currentFile)
                    writer.Close()
                End Using
            Else
                ' Cancelling leaves ProjectFileName empty, but currentFile already holds the new
                ' text.
                Return False
            End If

        Else
            ' With a known file name, the text is written without any prompt, replacing the
            ' previous contents.
            Using writer As TextWriter = New StreamWriter(surface.ProjectFileName, False, System.Text.Encoding.UTF7)
                writer.Write(currentFile)
                writer.Close()
            End Using
        End If
        Return True
    End Function

    ''' <summary>
    ''' Serializes the model exactly as Save does, but always shows the file dialog. When the model
    ''' is not dirty it returns True without showing the dialog. A cancelled dialog returns False
    ''' and leaves ProjectFileName unchanged.
    ''' </summary>
    Public Function SaveAs() As Boolean
        If Not dirty Then
            Return True
        End If
        Dim designerHost As IDesignerHost = CType(host.GetService(GetType(IDesignerHost)), IDesignerHost)
        root = designerHost.RootComponent
        Dim names As New Dictionary(Of IComponent, String)(designerHost.Container.Components.Count)
        Dim manager As IDesignerSerializationManager = CType(host.GetService(GetType(IDesignerSerializationManager)), IDesignerSerializationManager)
        Dim builder As New StringBuilder

        ' Rebuilt for the same reason as in Save: the parent indexes written by WriteObject come
        ' from this list.
        widgetIDs.Clear()
        For Each comp As Component In designerHost.Container.Components
            If comp.GetType() Is GetType(CustomMenuStrip) Then
                For Each wid As WidgetControl.IWidget In CType(comp, CustomMenuStrip).Items
                    widgetIDs.Add(wid)
                Next
            Else
                Dim nWid As WidgetControl.IWidget = TryCast(comp, WidgetControl.IWidget)
                If nWid IsNot Nothing Then
                    widgetIDs.Add(nWid)
                End If
            End If

        Next

        builder.AppendLine("")
        builder.AppendLine(widgetIDs.Count.ToString(CultureInfo.InvariantCulture))
        For Each comp As IComponent In designerHost.Container.Components
            If comp IsNot root AndAlso Not names.ContainsKey(comp) Then
                names.Add(comp, "")
                WriteObject(builder, comp)
            End If
        Next

        currentFile = builder.ToString()
        ' Ask if they want to save the file
        Dim dialog As New SaveFileDialog
        dialog.DefaultExt = ".scr"
        dialog.Filter = "Screen Builder Files|*.scr"
        If dialog.ShowDialog() = DialogResult.OK Then
            ' The chosen name becomes the project file, so a later Save writes to it directly.
            surface.ProjectFileName = dialog.FileName
            Using writer As TextWriter = New StreamWriter(dialog.FileName, False, System.Text.Encoding.UTF7)
                writer.Write(currentFile)
                writer.Close()
            End Using
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns the widgets on the surface, including widgets held as menu strip items. The strip
    ''' match here is a TryCast, so types derived from CustomMenuStrip are expanded too. The strip
    ''' itself is also added if it is a widget, and items that are not widgets are skipped.
    ''' widgetIDs is neither read nor changed.
    ''' </summary>
    Public Function GetWidgets() As List(Of WidgetControl.IWidget)
        Dim designerHost As IDesignerHost = CType(host.GetService(GetType(IDesignerHost)), IDesignerHost)
        root = designerHost.RootComponent
        Dim wids As New List(Of WidgetControl.IWidget)

        ' Unlike Save, the root component is not skipped here; it is added only if it is itself a
        ' widget.
        For Each comp As IComponent In designerHost.Container.Components
            Dim widget As WidgetControl.IWidget = TryCast(comp, WidgetControl.IWidget)
            If widget IsNot Nothing Then
                wids.Add(widget)
            End If
            Dim menu As CustomMenuStrip = TryCast(comp, CustomMenuStrip)

            If menu IsNot Nothing Then
                For Each it As ToolStripItem In menu.Items
                    widget = TryCast(it, WidgetControl.IWidget)
                    If widget IsNot Nothing Then
                        wids.Add(widget)
                    End If
                Next
            End If
        Next

        Return wids
    End Function
    ''' <summary>
    ''' BasicDesignerLoader override. This serializes the current model.
    ''' </summary>
    ''' <param name="serializationManager"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub PerformFlush(ByVal serializationManager As IDesignerSerializationManager)
        ' BasicDesignerLoader calls this to flush. The text is built into currentFile and nothing
        ' is written to disk. widgetIDs is not rebuilt here, so the parent indexes come from the
        ' list left by the most recent Save or SaveAs, or are -1 when that list is empty.
        If Not dirty Then
            Return
        End If
        Dim designerHost As IDesignerHost = CType(host.GetService(GetType(IDesignerHost)), IDesignerHost)
        root = designerHost.RootComponent
        Dim names As New Dictionary(Of IComponent, String)(designerHost.Container.Components.Count)
        Dim manager As IDesignerSerializationManager = CType(host.GetService(GetType(IDesignerSerializationManager)), IDesignerSerializationManager)
        Dim builder As New StringBuilder
        For Each comp As IComponent In designerHost.Container.Components
            If comp IsNot root AndAlso Not names.ContainsKey(comp) Then
                names.Add(comp, "")
                WriteObject(builder, comp)
            End If
        Next

        currentFile = builder.ToString()
    End Sub

    ''' <summary>
    ''' Write an Object's widget line and properties to the StringBuilder.
    ''' </summary>
    ''' <param name="document">The StringBuilder that will contain the serialized data.</param>
    ''' <param name="value">The Object whose property will be stored.</param>
    ''' <remarks></remarks>
    Private Sub WriteObject(ByVal document As StringBuilder, ByVal value As Object)
        ' This local shadows the host field. The designer lookup further down goes through Me.host
        ' explicitly.
        Dim host As IDesignerHost = CType(Me.host.GetService(GetType(IDesignerHost)), IDesignerHost)

        If value IsNot Nothing Then

            ' A menu strip is not written as a widget itself; each of its items gets its own
            ' block. The parent index is the index of the strip's Parent in widgetIDs. It is -1
            ' when that parent is not a widget in the list, because IndexOf returns -1 on no
            ' match.
            If value.GetType Is GetType(CustomMenuStrip) Then
                For Each widget As WidgetControl.IWidget In CType(value, CustomMenuStrip).Items
                    Dim widgetName As String = String.Empty
                    ' The type name comes from a public get_WidgetName method invoked without an
                    ' instance. When no such method exists the type name is empty, ProcessWidget
                    ' finds no matching type on reading, and ReadFile ignores that block.
                    Dim getWidgetName As MethodInfo = widget.GetType.GetMethod("get_WidgetName")
                    If getWidgetName IsNot Nothing Then
                        widgetName = CStr(getWidgetName.Invoke(Nothing, Nothing))
                    End If
                    Dim szName As String = DirectCast(WidgetControl.WidgetSharedLibrary.Attribute(widget, "NAME"), String)
                    ' Menu strip items have no position of their own. They are written with
                    ' the strip's widget as parent, zero position and size, and visible.
                    document.AppendLine(GenerateWidgetLine(widgetName, szName, widgetIDs.IndexOf(TryCast(CType(value, CustomMenuStrip).Parent, WidgetControl.IWidget)), 0, 0, 0, 0, True))
                    ' Lower-cased so the test below matches the widget's declared names against
                    ' reflected property names regardless of case.
                    Dim PropertyNames As New List(Of String)
                    For Each t As String In widget.PropertyNames
                        PropertyNames.Add(t.ToLower)
                    Next

                    ' A property is written when the widget lists it among its PropertyNames and
                    ' it is not one of unwrittenProps. Name, position and size travel on the
                    ' WIDGET line instead.
                    For Each prop As PropertyInfo In DirectCast(widget, Component).GetType.GetProperties
                        If unwrittenProps.Contains(prop.Name.ToLower()) Then
                            Continue For
                        End If
                        If Not unwrittenProps.Contains(prop.Name.ToLower()) AndAlso PropertyNames.Contains(prop.Name.ToLower) Then
                            WriteProperty(document, widget, prop)
                            Continue For
                        End If
                    Next prop

                    ' The END marker closes the block; ReadFile recognises it with StartsWith. The
                    ' blank line after it is skipped when reading.
                    document.AppendLine("4::END")
                    document.AppendLine()
                Next
            Else
                Dim widget As WidgetControl.IWidget = TryCast(value, WidgetControl.IWidget)

                If widget IsNot Nothing Then

                    Dim widgetName As String = String.Empty
                    Dim getWidgetName As MethodInfo = widget.GetType.GetMethod("get_WidgetName")
                    If getWidgetName IsNot Nothing Then
                        widgetName = CStr(getWidgetName.Invoke(Nothing, Nothing))
                    End If


                    ' Write the data for the current control.
                    Dim ctrl As Control = TryCast(widget, Control)
                    ' -1 marks a top-level widget; on reading, ProcessWidget wraps such a widget
                    ' in a new ContainedForm.
                    Dim parentIndex As Integer = -1
                    Dim pt As New Point()

                    If ctrl IsNot Nothing Then
                        ' Position relative to the design form's client origin, measured through
                        ' screen coordinates so that nesting depth does not matter.
                        pt = ControlPointToClient(ctrl)

                        Dim wid As WidgetControl.IWidget = TryCast(ctrl.Parent, WidgetControl.IWidget)

                        If wid IsNot Nothing Then
                            ' A widget inside another widget records that parent's index; its
                            ' position stays the control's own offset from the design form.
                            parentIndex = widgetIDs.IndexOf(wid)
                            Dim cwidth As Integer = DirectCast(WidgetSharedLibrary.Attribute(widget, "Width"), Integer)
                            Dim cheight As Integer = DirectCast(WidgetSharedLibrary.Attribute(widget, "Height"), Integer)
                            pt = ControlPointToClient(ctrl)
                        Else
                            Dim cform As ContainedForm = TryCast(ctrl.Parent, ContainedForm)
                            ' A widget hosted directly by a ContainedForm keeps parent index -1
                            ' and records the client origin of that form instead of its own.
                            ' ProcessWidget reverses this by subtracting border and caption sizes
                            ' to get the form's outer Location.
                            If cform IsNot Nothing Then
                                Dim cwidth As Integer = cform.Width
                                Dim cheight As Integer = cform.Height
                                pt = ControlPointToClient(cform)
                            End If
                        End If

                    Else
                        ' handle menu options
                        If value.GetType() Is GetType(WMenuButton.WMenuButton) OrElse value.GetType() Is GetType(WMenuToggle.WMenuToggle) OrElse value.GetType() Is GetType(WMenuSeparator.WMenuSeparator) Then
                            ' Menu buttons, toggles and separators are ToolStripItems rather than
                            ' Controls. They keep position (0,0), and their parent is the index of
                            ' the OwnerItem they drop down from, or -1 when they have none.
                            Dim collector As Component = TryCast(widget, Component)
                            Dim tsitem As ToolStripItem = TryCast(value, ToolStripItem)
                            If tsitem.OwnerItem IsNot Nothing Then
                                Dim wid As WidgetControl.IWidget = TryCast(tsitem.OwnerItem, WidgetControl.IWidget)

                                parentIndex = widgetIDs.IndexOf(wid)
                            End If

                        End If
                    End If
                    ' Determine if the object is visible 
                    Dim visible As Boolean = True
                    ' Only the two designer types tested here supply a saved visibility. Widgets
                    ' with any other designer, or no ControlDesigner, are written as visible.
                    Dim designer As ControlDesigner = TryCast(Me.host.GetDesigner(DirectCast(widget, Component)), ControlDesigner)
                    If designer IsNot Nothing Then
                        If designer.GetType Is GetType(CustomControlDesigner) Then
                            Dim widgetDesigner As CustomControlDesigner = CType(designer, CustomControlDesigner)
                            visible = widgetDesigner.Visible
                        ElseIf designer.GetType() Is GetType(PrinterControlDesigner) Then
                            Dim widgetDesigner As PrinterControlDesigner = CType(designer, PrinterControlDesigner)
                            visible = widgetDesigner.Visible
                        End If
                    End If

                    ' Width and Height are read through the widget's attributes and unboxed with
                    ' DirectCast, so both attributes must hold Integer values.
                    document.AppendLine(GenerateWidgetLine(widgetName, DirectCast(WidgetSharedLibrary.Attribute(widget, "NAME"), String), parentIndex, pt.X, pt.Y, DirectCast(WidgetSharedLibrary.Attribute(widget, "Width"), Integer), DirectCast(WidgetSharedLibrary.Attribute(widget, "Height"), Integer), visible))

                    ' Same case-insensitive filter as for menu strip items, here applied to the
                    ' properties of the object's runtime type.
                    Dim listAttr As New List(Of String)
                    For Each t As String In widget.PropertyNames
                        listAttr.Add(t.ToLower)
                    Next
                    For Each prop As PropertyInfo In value.GetType().GetProperties
                        If unwrittenProps.Contains(prop.Name.ToLower) Then
                            Continue For
                        End If
                        If Not unwrittenProps.Contains(prop.Name.ToLower()) AndAlso listAttr.Contains(prop.Name.ToLower) Then
                            WriteProperty(document, widget, prop)
                        End If
                    Next prop

                    document.AppendLine("4::END")
                    document.AppendLine()
                End If

            End If

        End If
    End Sub

    ''' <summary>
    ''' Appends one "len:NAME value" line, but only when the property differs from the same property
    ''' on a default instance of the widget's type. Default instances are created once per full type
    ''' name and kept in defaultInstances. On later calls the cached control's Size is set to this
    ''' control's size first, so the comparison is made at the same size. The first call for a type
    ''' compares against the freshly initialized size.
    ''' </summary>
    Private Sub WriteProperty(ByVal document As StringBuilder, ByVal value As Object, ByVal prop As PropertyInfo)
        Try

            Dim builder As New StringBuilder

            If Not defaultInstances.ContainsKey(value.GetType().FullName) Then
                defaultInstances.Add(value.GetType().FullName, value.GetType().Assembly.CreateInstance(value.GetType().FullName))
                DirectCast(defaultInstances.Item(value.GetType().FullName), WidgetControl.IWidget).Initialize()
            Else
                Dim ctrl As Control = TryCast(value, Control)
                If ctrl IsNot Nothing Then
                    defaultInstances.Item(value.GetType().FullName).Size = ctrl.Size
                End If
            End If

            ' Read-only and indexed properties are skipped, and nothing is written when either
            ' value is Nothing or the two values are Equal.
            If prop.CanWrite AndAlso prop.GetIndexParameters().Length = 0 Then
                Dim current As Object = prop.GetValue(value, Nothing)
                Dim defaultValue As Object = prop.GetValue(defaultInstances.Item(value.GetType().FullName), Nothing)
                If current IsNot Nothing AndAlso defaultValue IsNot Nothing AndAlso Not current.Equals(defaultValue) Then
                    Dim type As Type = current.GetType()
                    ' A NumberOrString property gets an "S" before its name, and the length counts
                    ' that letter. For example, Value becomes "6:SVALUE ". FontSize is written
                    ' under the name FONT as "4:FONT ", and any other name such as Caption becomes
                    ' "7:CAPTION ".
                    If type Is GetType(NumberOrString) OrElse type Is GetType(NumberOrString()) Then
                        builder.Append((prop.Name.Length + 1).ToString() + ":S" + prop.Name.ToUpperInvariant() + " ")
                    ElseIf prop.Name.Equals("FontSize") Then
                        Dim fntstr As String = "Font"
                        builder.Append(fntstr.Length.ToString() + ":" + fntstr.ToUpperInvariant() + " ")
                    Else
                        builder.Append(prop.Name.Length.ToString() + ":" + prop.Name.ToUpperInvariant() + " ")
                    End If
                    ' Enums are written as their Int32 value. ProcessAttributes parses them back
                    ' from the unprefixed text.
                    If type.BaseType Is GetType(System.Enum) Then
                        builder.AppendLine(Convert.ToInt32(current).ToString())
                    ElseIf type Is GetType(Boolean) Then
                        If CBool(current) Then
                            builder.AppendLine("1")
                        Else
                            builder.AppendLine("0")
                        End If
                    ElseIf type Is GetType(String) OrElse type Is GetType(NumberOrString) Then
                        ' Length-prefixed, so the text may contain spaces or colons. For example,
                        ' "Hello" becomes "5:Hello", and the reader keeps everything after the
                        ' first colon.
                        builder.AppendLine(current.ToString().Length.ToString() + ":" + current.ToString())
                    ElseIf type Is GetType(Double) OrElse type Is GetType(Integer) OrElse type Is GetType(Long) OrElse type Is GetType(Single) OrElse type Is GetType(Number) OrElse type Is GetType(Int16) Then
                        ' Plain numbers use current-culture formatting, as do the Parse calls in
                        ' ProcessAttributes, so both ends rely on the same culture.
                        builder.AppendLine(current.ToString())

                    ElseIf type Is GetType(Complex_Number) Then
                        ' Written as "r i", the two numbers the reader splits on the space.
                        builder.AppendLine(current.ToString())
                    ElseIf type Is GetType(Integer()) Then
                        ' Arrays are written as a count, then " len:item" for each item. For
                        ' example, {3, 42} becomes "2 1:3 2:42". For an empty array the builder is
                        ' cleared, so the name prefix is dropped as well and no line is written.
                        Dim iarray As Integer() = DirectCast(current, Integer())
                        If iarray.Length = 0 Then
                            builder.Length = 0
                        Else
                            builder.Append(iarray.Length.ToString())
                            For Each i As Integer In iarray
                                builder.Append(" " + i.ToString().Length.ToString() + ":" + i.ToString())
                            Next
                            builder.AppendLine()
                        End If

                    ElseIf type Is GetType(String()) Then
                        ' String items carry their length, which lets ParseStringArray read items
                        ' that contain spaces or colons.
                        Dim sarray As String() = DirectCast(current, String())
                        If sarray.Length = 0 Then
                            builder.Length = 0
                        Else
                            builder.Append(sarray.Length.ToString())
                            For Each s As String In sarray
                                builder.Append(" " + s.Length.ToString() + ":" + s)
                            Next
                            builder.AppendLine()
                        End If

                    ElseIf type Is GetType(Double()) Then
                        Dim darray As Double() = DirectCast(current, Double())
                        If darray.Length = 0 Then
                            builder.Length = 0
                        Else
                            builder.Append(darray.Length.ToString())
                            For Each d As Double In darray
                                builder.Append(" " + d.ToString().Length.ToString() + ":" + d.ToString())
                            Next
                            builder.AppendLine()
                        End If

                    ElseIf type Is GetType(Single()) Then
                        Dim farray As Single() = DirectCast(current, Single())
                        If farray.Length = 0 Then
                            builder.Length = 0
                        Else
                            builder.Append(farray.Length.ToString())
                            For Each f As Single In farray
                                builder.Append(" " + f.ToString().Length.ToString() + ":" + f.ToString())
                            Next
                            builder.AppendLine()
                        End If
                    ElseIf type Is GetType(NumberOrString()) Then
                        Dim farray As NumberOrString() = DirectCast(current, NumberOrString())
                        If farray.Length = 0 Then
                            builder.Length = 0
                        Else
                            builder.Append(farray.Length.ToString())
                            For Each f As NumberOrString In farray
                                builder.Append(" " + f.ToString().Length.ToString() + ":" + f.ToString())
                            Next
                            builder.AppendLine()
                        End If
                    ElseIf type Is GetType(Drawing.Font) Then
                        ' Written as the definition from WriteFontDefinition with its own length
                        ' prefix, for example "12:8 BY 12,BOLD". The extra leading space is
                        ' removed by the Trim in ProcessAttributes.
                        Dim fontval As Drawing.Font = TryCast(current, Drawing.Font)
                        If Not fontval Is Nothing Then
                            Dim sDef As String = WriteFontDefinition(fontval)
                            builder.AppendLine(" " + sDef.Length.ToString(CultureInfo.InvariantCulture) + ":" + sDef)
                        End If

                    ElseIf type Is GetType(StringOrStringArray) Then

                        ' A single string is written like a plain string, and an array like a
                        ' String() array. soa.t decides which form applies; for any other t, only
                        ' the name prefix remains in the builder.
                        Dim soa As StringOrStringArray = DirectCast(current, StringOrStringArray)
                        If soa.t Is GetType(String) Then
                            builder.AppendLine(soa.s.Length.ToString + ":" + soa.s.ToString)
                        ElseIf soa.t Is GetType(String()) Then
                            If soa.a.Length = 0 Then
                                builder.Length = 0
                            Else
                                builder.Append(soa.a.Length.ToString())
                                For Each s As String In soa.a
                                    builder.Append(" " + s.Length.ToString() + ":" + s)
                                Next
                                builder.AppendLine()
                            End If

                        End If

                    ElseIf type Is GetType(IntegerOrIntegerArray) Then

                        ' A single integer is written length-prefixed, for example "2:42", and an
                        ' array in the same count-then-items form as Integer().
                        Dim soa As IntegerOrIntegerArray = DirectCast(current, IntegerOrIntegerArray)
                        If soa.t Is GetType(Integer) Then
                            builder.AppendLine(soa.n.ToString.Length.ToString + ":" + soa.n.ToString)
                        ElseIf soa.t Is GetType(Integer()) Then
                            If soa.a.Length = 0 Then
                                builder.Length = 0
                            Else
                                builder.Append(soa.a.Length.ToString())
                                For Each s As Integer In soa.a
                                    Dim pval As String = CStr(s)

                                    builder.Append(" " + pval.Length.ToString() + ":" + pval)
                                Next
                                builder.AppendLine()
                            End If

                        End If
                    ElseIf type Is GetType(Color) Then
                        Dim c As Color = DirectCast(current, Color)
                        ' Colors are written as the pen number returned by ScreenBuilderGetPen.
                        ' ProcessAttributes turns that number back into a Color with
                        ' ScreenBuilderGetColor.
                        Dim n As Integer = WidgetSharedLibrary.ScreenBuilderGetPen(c)
                        builder.AppendLine(n.ToString().Length.ToString() + ":" + n.ToString())
                    Else
                        ' Any property type not listed above reports through a message box.
                        MessageBox.Show("No Valid Type")
                    End If

                End If
            End If


            ' An empty builder here means the property matched its default or was an empty array.
            If builder.Length > 0 Then
                document.Append(builder.ToString())
            End If
            builder = Nothing
        Catch ex As Exception
            ' An exception while creating the default instance, or while reading or formatting a
            ' value, drops only this property; WriteObject carries on with the next one.
            Return
        End Try

    End Sub

    ''' <summary>
    ''' Generate the standard line used by the widget line
    ''' </summary>
    ''' <param name="type"></param>
    ''' <param name="name"></param>
    ''' <param name="parentIndex"></param>
    ''' <param name="x"></param>
    ''' <param name="y"></param>
    ''' <param name="width"></param>
    ''' <param name="height"></param>
    ''' <param name="visible"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GenerateWidgetLine(ByVal type As String, ByVal name As String, ByVal parentIndex As Integer, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal visible As Boolean) As String
        ' Builds the header of a widget block. For example, ("Button", "OK", 2, 10, 20, 80, 24,
        ' True) gives "WIDGET 6:BUTTON 2:OK 2 10 20 80 24 1". The type is upper-cased while the
        ' name keeps its case. The fixed "WIDGET " prefix is 7 characters, which is where
        ' ProcessWidget starts parsing.
        Dim str As String = "1"
        If Not visible Then
            str = "0"
        End If
        Return ("WIDGET " + type.Length.ToString() + ":" + type.ToUpperInvariant() + " " + name.Length.ToString() + ":" + name + " " + parentIndex.ToString() + " " + x.ToString() + " " + y.ToString() + " " + width.ToString() + " " + height.ToString() + " " + str)
    End Function

    ''' <summary>
    ''' This gets called after BeginLoad completes, initiating the serialization/marshalling process. 
    ''' We call host.EndLoad() immediately as we load the widget files.
    ''' </summary>
    ''' <param name="serializationManager"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub PerformLoad(ByVal serializationManager As IDesignerSerializationManager)
        ' We need several services, so let's get references to them.
        host = Me.LoaderHost
        ' Without a loader host, no components can be created, so loading stops here.
        If (host Is Nothing) Then
            Throw New ArgumentNullException("BasicHostLoader.BeginLoad: Invalid DesignerLoaderHost.")
        End If
        Dim err As New ArrayList
        Dim success As Boolean = True
        Dim formName As String

        ' The root design form is made first; with a file name, the file's widgets are then read
        ' onto it.
        surface.DesignForm = CType(host.CreateComponent(GetType(Form), "BPBaseDesignForm"), Form)
        ' The design form is created before reading because ProcessWidget parents ContainedForms
        ' to it and converts coordinates against it. The name handed to EndLoad is BaseForm for a
        ' new screen, otherwise the name of the first widget read, or empty when none was read.
        If String.IsNullOrEmpty(fileName) Then
            formName = "BaseForm"
        Else
            formName = ReadFile(fileName, err, Nothing)
        End If
        ' ReadFile does not add to err, and success stays True here, so EndLoad receives a
        ' successful result with an empty error list.
        host.EndLoad(formName, success, err)

        ' dirty is left True so the first Save after loading writes the file.
        dirty = True
        unsaved = False
    End Sub

    ''' <summary>
    ''' Read the file
    ''' </summary>
    ''' <param name="fileName">Filename</param>
    ''' <param name="errors">ArrayList of error strings</param>
    ''' <param name="doc">XML document (not used)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadFile(ByVal fileName As String, ByVal errors As ArrayList, ByRef doc As XmlDocument) As String
        ' currentWidget is set by a WIDGET line and cleared by the END line. While it is set,
        ' every non-empty line goes to ProcessAttributes, even one that starts with WIDGET. The
        ' errors and doc parameters are not used.
        Dim line As String = Nothing
        Dim mode As Integer = 0
        Dim currentWidget As WidgetControl.IWidget = Nothing
        ' widgets is reset on each read. A widget's position in it is the parent index that later
        ' WIDGET lines refer to.
        widgets = New List(Of WidgetControl.IWidget)
        Try
            ' The reader is held in the sr field rather than a local so ReadAnotherLine can pull
            ' continuation lines for arrays during ProcessAttributes.
            sr = New StreamReader(fileName, System.Text.Encoding.UTF7)
            Do
                line = sr.ReadLine()
                ' Blank lines are skipped, and so are the header lines Save writes before the
                ' first WIDGET line.
                If Not String.IsNullOrEmpty(line) Then
                    If currentWidget IsNot Nothing Then
                        If line.StartsWith("4::END") Then
                            ' A widget is added only when its END line is reached. A block whose
                            ' WIDGET line yields Nothing is not added, so widgets can hold fewer
                            ' entries than the file has WIDGET lines.
                            widgets.Add(currentWidget)
                            currentWidget = Nothing
                        Else
                            Try
                                ProcessAttributes(currentWidget, line)
                            Catch ex As Exception
                                ' A property line that throws is reported on the console and
                                ' skipped; the widget keeps its other properties.
                                Console.WriteLine("Cannot process the following line:" & line)
                            End Try
                        End If
                    Else
                        If line.StartsWith("WIDGET") Then
                            ' ProcessWidget returns Nothing for an unknown type name. Lines up to
                            ' the next WIDGET line are then ignored, because currentWidget stays
                            ' Nothing.
                            currentWidget = ProcessWidget(line)
                        End If


                    End If
                End If

            Loop Until line Is Nothing

        Catch ex As Exception
            ' A failure to open or read the file is shown to the user. Widgets read before the
            ' failure are kept and counted below.
            MessageBox.Show(ex.Message, "Doh!")
        Finally
            If sr IsNot Nothing Then
                sr.Close()
                sr = Nothing
            End If
        End Try
        If (widgets.Count > 0) Then
            ' The first widget read is selected in the main form's property grid, and its control
            ' name is returned as the root name.
            My.Forms.MainForm.PropertyGrid1.SelectedObject = widgets(0)
            Dim c As Control = TryCast(widgets(0), Control)
            Return c.Name
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the next line from the open file, trimmed. It returns an empty string when no file
    ''' is open. Lines consumed here never reach ReadFile's loop, so a continuation line is not
    ''' mistaken for a property line.
    ''' </summary>
    Private Function ReadAnotherLine() As String
        Dim line As String = String.Empty
        If sr IsNot Nothing Then
            line = sr.ReadLine().Trim()
        End If
        Return line
    End Function

    ''' <summary>
    ''' Process a WIDGET line
    ''' </summary>
    ''' <param name="definition"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ProcessWidget(ByVal definition As String) As WidgetControl.IWidget
        ' Parses a WIDGET line, creates the widget, names it, attaches it to its parent and
        ' applies position, size, font and visibility. Example: "WIDGET 6:BUTTON 2:OK 2 10 20 80
        ' 24 1". The first colon is at 8, so the length is 6 and the type is "BUTTON". The next
        ' colon is at 17; " 2" parses to 2 because TryParse accepts leading white space, so the
        ' name is "OK". The rest splits into parent 2, x 10, y 20, width 80, height 24 and visible
        ' 1. Any exception is swallowed, and whatever obj holds by then is returned.
        Dim attr() As String
        Dim index As Integer = 7
        Dim colonAt As Integer = definition.IndexOf(":"c)
        Dim length As Integer = 0
        Dim obj As WidgetControl.IWidget = Nothing
        Dim comp As IComponent = Nothing
        Dim ctrl As Control = Nothing
        Try

            If Int32.TryParse(definition.Substring(index, colonAt - index), length) Then
                index = colonAt + 1
                Dim typeName As String = definition.Substring(index, length)
                Dim instanceName As String = String.Empty
                index += length
                colonAt = definition.IndexOf(":"c, index)
                If Int32.TryParse(definition.Substring(index, colonAt - index), length) Then
                    ' Unknown type names return Nothing before anything is created. A pulldown
                    ' menu is created with New rather than through the host, and it is not a
                    ' Control, so ctrl stays Nothing for it.
                    If m_types.ContainsKey(typeName) Then
                        If typeName.Equals("PULLDOWN MENU") Then
                            obj = New WPullDownMenu.WPullDownMenu()
                            comp = DirectCast(obj, IComponent)
                        Else
                            comp = host.CreateComponent(m_types(typeName))
                            obj = DirectCast(comp, WidgetControl.IWidget)
                            ctrl = TryCast(comp, Control)
                        End If

                    Else
                        Return Nothing
                    End If

                    index = colonAt + 1
                    instanceName = definition.Substring(index, length)

                    ' ctrl is Nothing for components that are not Controls, namely the pulldown
                    ' menu and the menu item types. Those get Name and Text set on the item
                    ' directly, as well as through the widget's Name attribute.
                    If ctrl Is Nothing Then
                        Select Case typeName
                            Case "PULLDOWN MENU"
                                Dim wpd As WPullDownMenu.WPullDownMenu = DirectCast(obj, WPullDownMenu.WPullDownMenu)
                                wpd.Name = instanceName
                                wpd.Text = instanceName
                                WidgetSharedLibrary.Attribute(comp, "Name") = instanceName
                            Case "MENU BUTTON"

                                Dim wmb As WMenuButton.WMenuButton = DirectCast(obj, WMenuButton.WMenuButton)
                                wmb.Name = instanceName
                                wmb.Text = instanceName
                                WidgetSharedLibrary.Attribute(comp, "Name") = instanceName
                            Case "MENU TOGGLE"
                                Dim wmb As WMenuToggle.WMenuToggle = DirectCast(obj, WMenuToggle.WMenuToggle)
                                wmb.Name = instanceName
                                wmb.Text = instanceName
                                WidgetSharedLibrary.Attribute(comp, "Name") = instanceName
                            Case "MENU SEPARATOR"

                                Dim wmb As WMenuSeparator.WMenuSeparator = DirectCast(obj, WMenuSeparator.WMenuSeparator)
                                wmb.Name = instanceName
                                wmb.Text = instanceName
                                WidgetSharedLibrary.Attribute(comp, "Name") = instanceName

                        End Select
                    Else
                        ctrl.Name = instanceName
                        WidgetSharedLibrary.Attribute(comp, "Name") = instanceName
                    End If


                    index += length
                    ' What follows the name is split on spaces. Its six fields are read in order
                    ' as parent index, x, y, width, height and visible flag.
                    attr = definition.Substring(index).Split(New Char() {" "c}, System.StringSplitOptions.RemoveEmptyEntries)

                    Dim zIndex As Integer = 0
                    Dim locked As Int16 = 0
                    Dim parent As Integer = Int32.Parse(attr(0))
                    Dim posX As Integer = Int32.Parse(attr(1))
                    Dim posY As Integer = Int32.Parse(attr(2))
                    Dim width As Integer = Int32.Parse(attr(3))
                    Dim height As Integer = Int32.Parse(attr(4))
                    Dim visible As Integer = Int32.Parse(attr(5))
                    Dim tabIndex As String = ""
                    Dim title As String = ""
                    Dim fontIndex As Int16 = 0
                    Dim parentForm As ContainedForm = Nothing
                    Dim result As Errors

                    ' Any non-zero flag counts as visible.
                    Dim isVisible As Boolean = (visible <> 0)
                    ' A top-level widget gets its own ContainedForm on the design form. The saved
                    ' point is that form's client origin, so border and caption sizes are
                    ' subtracted to get its outer Location. For example, with a 3D border of 2 and
                    ' a caption height of 23, a saved (100, 100) gives a Location of (96, 72). The
                    ' widget then fills the form, which carries the widget's Title and, when one
                    ' can be made, its toolbox bitmap as the window icon.
                    If parent = -1 Then
                        parentForm = TryCast(host.CreateComponent(GetType(ContainedForm)), ContainedForm)

                        If parentForm IsNot Nothing Then
                            parentForm.Parent = surface.DesignForm
                            posX -= SystemInformation.Border3DSize.Width * 2
                            posY -= SystemInformation.CaptionHeight + SystemInformation.Border3DSize.Height * 2 + 1
                            parentForm.Location = New Point(posX, posY)
                            parentForm.Size = New Size(width, height)
                            parentForm.Title = CStr(WidgetControl.WidgetSharedLibrary.Attribute(ctrl, "Title"))
                            parentForm.Refresh()
                            Dim attribute As System.Drawing.ToolboxBitmapAttribute = TryCast(TypeDescriptor.GetAttributes(ctrl.GetType)(GetType(System.Drawing.ToolboxBitmapAttribute)), System.Drawing.ToolboxBitmapAttribute)

                            If attribute IsNot Nothing Then
                                Dim img As Bitmap = TryCast(attribute.GetImage(ctrl.GetType(), False), Bitmap)
                                Try
                                    If img IsNot Nothing Then
                                        Try
                                            Dim ico As Icon = System.Drawing.Icon.FromHandle(img.GetHicon)
                                            parentForm.Icon = ico
                                        Catch
                                        End Try
                                    End If
                                Finally
                                End Try
                            End If
                            ctrl.Parent = parentForm
                            ctrl.Dock = DockStyle.Fill
                        End If
                    Else
                        ' The parent index refers to an entry in widgets, so the parent's block
                        ' must appear earlier in the file. A pulldown menu joins the first
                        ' CustomMenuStrip found among the parent control's children. When none is
                        ' there, a new strip is created and added to the parent.
                        If typeName = "PULLDOWN MENU" Then
                            Dim csm As CustomMenuStrip = Nothing
                            Dim pdb As WPullDownMenu.WPullDownMenu = TryCast(obj, WPullDownMenu.WPullDownMenu)


                            Dim p As Control = TryCast(widgets(parent), Control)
                            ' First see if the menu strip is in the form
                            For Each c As Control In p.Controls
                                If c.GetType Is GetType(CustomMenuStrip) Then
                                    csm = CType(c, CustomMenuStrip)
                                    Exit For
                                End If
                            Next

                            If csm Is Nothing Then
                                ' we need to create it
                                csm = CType(host.CreateComponent(GetType(CustomMenuStrip)), CustomMenuStrip)
                                Dim pCtrl As Control = TryCast(widgets(parent), Control)
                                If pCtrl IsNot Nothing Then
                                    pCtrl.Controls.Add(csm)
                                End If
                            End If
                            csm.Items.Add(pdb)

                        Else
                            ' Every other widget attaches itself through AddToParent, which
                            ' receives the parent widget read earlier.
                            result = obj.AddToParent(widgets(parent))
                            ' When AddToParent reports ERR_BPLUS_NOTIMPLEMENTED, the control is
                            ' attached directly to the parent's controls and brought to the
                            ' front.
                            If result = Errors.ERR_BPLUS_NOTIMPLEMENTED Then
                                If widgets.Count > parent Then
                                    ctrl.Parent = DirectCast(widgets(parent), Control)
                                    ctrl.Parent.Controls.Add(ctrl)
                                    ctrl.BringToFront()
                                End If
                            End If

                        End If
                    End If

                    ' The system font is applied before this widget's property lines are read, so
                    ' a FONT line in the block is processed after it.
                    Dim sysfont As Font = WidgetManagement.GetSystemFont
                    If sysfont IsNot Nothing AndAlso obj.HasAttribute("Font") Then
                        obj.Attribute("Font") = sysfont
                    End If

                    ' Visibility is restored on the same two designer types WriteObject reads it
                    ' from; other designers leave the control as it is.
                    Dim designer As IDesigner = host.GetDesigner(DirectCast(obj, Component))
                    If designer IsNot Nothing Then
                        If designer.GetType Is GetType(CustomControlDesigner) Then
                            Dim widgetDesigner As CustomControlDesigner = CType(designer, CustomControlDesigner)

                            widgetDesigner.Visible = isVisible
                        ElseIf designer.GetType() Is GetType(PrinterControlDesigner) Then
                            Dim widgetDesigner As PrinterControlDesigner = CType(designer, PrinterControlDesigner)
                            widgetDesigner.Visible = isVisible
                        End If
                    End If

                    If typeName = "PULLDOWN MENU" Then
                        ' The cast to ToolStripMenuItem and the read of Owner rely on the pulldown
                        ' menu having been added to a strip just above.
                        Dim ti As ToolStripMenuItem = TryCast(obj, ToolStripMenuItem)
                        ' The item's Owner is the menu strip it was just added to. Its height
                        ' is kept in m_pdmAdjust and subtracted from the Y of every later child
                        ' of the control that holds the strip.
                        m_pdmAdjust = ti.Owner.Height
                    End If

                    ' Only Controls with a widget parent are placed through attributes here.
                    ' Top-level widgets were already sized by their ContainedForm and docked to
                    ' fill it. The saved point is relative to the design form and is converted
                    ' into the parent's client coordinates.
                    If ctrl IsNot Nothing AndAlso parent > -1 Then
                        WidgetSharedLibrary.Attribute(obj, "Width") = width
                        WidgetSharedLibrary.Attribute(obj, "Height") = height
                        Dim pt2 As Point = ClientPointToControl(New Point(posX, posY), ctrl.Parent)

                        WidgetSharedLibrary.Attribute(obj, "X") = pt2.X
                        ' Once a pulldown menu has been loaded, the children of the control
                        ' that holds its strip are moved up by the strip height. For example, a
                        ' saved Y of 40 with a 24-pixel strip becomes 16.
                        Dim pdmAdjust As Integer = 0
                        ' The whole parent's child list is scanned, so the adjustment applies
                        ' whenever the parent holds a menu strip, wherever that strip appears in
                        ' the list.
                        For Each c As Control In ctrl.Parent.Controls
                            If c.GetType Is GetType(CustomMenuStrip) Then
                                pdmAdjust = m_pdmAdjust
                            End If
                        Next
                        WidgetSharedLibrary.Attribute(obj, "Y") = pt2.Y - pdmAdjust
                    End If


                End If
            End If

        Catch ex As Exception
            ' Do nothing for now
        End Try

        Return obj
    End Function


    ''' <summary>
    ''' Applies one property line to widget. The conversion is chosen by the property's type. Names
    ''' are matched through the widget's attribute accessors, and lines naming an attribute the
    ''' widget lacks are ignored.
    ''' </summary>
    Private Sub ProcessAttributes(ByVal widget As WidgetControl.IWidget, ByVal definition As String)

        Dim colonAt As Integer, nameLength As Integer
        Dim index As Integer = 0
        Dim value As String, attr As String
        Dim valueText As String

        colonAt = definition.IndexOf(":"c)
        nameLength = 0
        value = Nothing
        attr = Nothing
        valueText = Nothing

        ' A line has the form "len:NAME value". For example, "4:FONT 12:8 BY 12,BOLD" gives
        ' attr "FONT" and valueText "12:8 BY 12,BOLD".
        If Int32.TryParse(definition.Substring(index, colonAt - index), nameLength) Then
            index = colonAt + 1
            ' Spaces are removed from the name, so the widget's attribute names are looked up
            ' without spaces.
            attr = definition.Substring(index, nameLength).Replace(" ", "")
            index += nameLength
            valueText = definition.Substring(index).Trim()
            ' value is set only when the text has no colon. Enums and plain numbers use it, while
            ' length-prefixed values take valueText after its first colon.
            If Not valueText.Contains(":") Then
                value = valueText
            End If
        End If

        If Not String.IsNullOrEmpty(attr) AndAlso Not String.IsNullOrEmpty(valueText) Then

            ' Reading the attribute first lets the conversion follow the runtime type of its
            ' current value.
            Dim pinfo As Object = WidgetSharedLibrary.Attribute(widget, attr)
            ' The conversion follows the type of the property's current value, or its declared
            ' type while the value is Nothing.
            If pinfo IsNot Nothing OrElse WidgetSharedLibrary.HasAttribute(widget, attr) Then
                Dim propType As System.Type
                If pinfo IsNot Nothing Then
                    propType = pinfo.GetType
                Else
                    propType = WidgetSharedLibrary.AttributeType(widget, attr)
                End If
                If propType.BaseType Is GetType(System.Enum) Then
                    ' Enum values arrive as their Int32 number and are stored as an Integer.
                    WidgetSharedLibrary.Attribute(widget, attr) = Int32.Parse(value)
                ElseIf propType Is GetType(Boolean) Then
                    Dim bval As Boolean = False
                    If valueText = "1" Then
                        bval = True
                    End If
                    WidgetSharedLibrary.Attribute(widget, attr) = bval

                ElseIf propType Is GetType(Single) Then
                    Dim oneSingle As Single = Single.Parse(value)
                    WidgetSharedLibrary.Attribute(widget, attr) = oneSingle
                ElseIf propType Is GetType(Double) Then
                    Dim oneDouble As Double = Double.Parse(value)
                    WidgetSharedLibrary.Attribute(widget, attr) = oneDouble
                ElseIf propType Is GetType(Integer) Then
                    WidgetSharedLibrary.Attribute(widget, attr) = Integer.Parse(value)
                ElseIf propType Is GetType(Long) Then
                    WidgetSharedLibrary.Attribute(widget, attr) = Long.Parse(value)
                ElseIf propType Is GetType(Int16) Then
                    WidgetSharedLibrary.Attribute(widget, attr) = Int16.Parse(value)

                ElseIf propType Is GetType(Complex_Number) Then
                    ' A complex value is two numbers separated by a space, parsed as the real part
                    ' then the imaginary part.
                    Dim s() As String = (valueText.Substring(0)).Split(New Char() {" "c}, System.StringSplitOptions.RemoveEmptyEntries)
                    Dim oneComplex As Complex_Number
                    oneComplex.r = Double.Parse(s(0))
                    oneComplex.i = Double.Parse(s(1))
                    WidgetSharedLibrary.Attribute(widget, attr) = oneComplex

                ElseIf propType Is GetType(String) Then
                    ' For "5:Hello" this stores "Hello". Because the text after the first colon is
                    ' kept whole, the value may itself contain colons.
                    WidgetSharedLibrary.Attribute(widget, attr) = valueText.Substring(valueText.IndexOf(":") + 1)

                ElseIf propType Is GetType(Integer()) Then
                    Dim integerArray As Integer() = ParseIntegerArray(valueText)
                    WidgetSharedLibrary.Attribute(widget, attr) = integerArray

                ElseIf propType Is GetType(String()) Then
                    ' An empty result leaves the widget's current array in place instead of
                    ' storing an empty one.
                    Dim stringArray As String() = ParseStringArray(valueText)
                    If stringArray.Length > 0 Then
                        WidgetSharedLibrary.Attribute(widget, attr) = stringArray
                    End If

                ElseIf propType Is GetType(Double()) Then
                    Dim doubleArray As Double() = ParseDoubleArray(valueText)
                    WidgetSharedLibrary.Attribute(widget, attr) = doubleArray
                ElseIf propType Is GetType(Single()) Then
                    Dim singleArray As Single() = ParseSingleArray(valueText)
                    WidgetSharedLibrary.Attribute(widget, attr) = singleArray
                ElseIf propType Is GetType(Font) Then
                    ' A font line is stored as text under FONTS, not under the attribute named in
                    ' the line. For "12:8 BY 12,BOLD" the stored text is "8 BY 12,BOLD".
                    WidgetSharedLibrary.Attribute(widget, "FONTS") = valueText.Substring(valueText.IndexOf(":") + 1)
                ElseIf propType Is GetType(Color) Then
                    ' The number after the colon is a pen number, which ScreenBuilderGetColor maps
                    ' back to the Color WriteProperty started from.
                    Dim pencolor As Color = WidgetSharedLibrary.ScreenBuilderGetColor(CInt(valueText.Substring(valueText.IndexOf(":") + 1)))
                    WidgetSharedLibrary.Attribute(widget, attr) = pencolor

                ElseIf propType Is GetType(NumberOrString()) Then
                    ' Each length-prefixed item becomes a NumberOrString built from its text.
                    Dim sArray() As String = ParseStringArray(valueText)
                    Dim l As New List(Of NumberOrString)
                    For Each s As String In sArray
                        l.Add(New NumberOrString(s))
                    Next
                    WidgetSharedLibrary.Attribute(widget, attr) = l.ToArray()

                ElseIf propType Is GetType(StringOrStringArray) Then
                    WidgetSharedLibrary.Attribute(widget, attr) = New StringOrStringArray(valueText.Substring(valueText.IndexOf(":") + 1))

                ElseIf propType Is GetType(NumberOrString) Then
                    WidgetSharedLibrary.Attribute(widget, attr) = New NumberOrString(valueText.Substring(valueText.IndexOf(":") + 1))
                ElseIf propType Is GetType(IntegerOrIntegerArray) Then

                ElseIf propType Is GetType(Number) Then
                    ' A Number is rebuilt from the text after the first colon.
                    WidgetSharedLibrary.Attribute(widget, attr) = New Number(valueText.Substring(valueText.IndexOf(":") + 1))

                End If

            End If

        End If


    End Sub

    ''' <summary>
    ''' Reads "count len:item len:item ...". Each item is cut out by its length, so items may
    ''' contain spaces and colons. For "3 5:Alpha 4:Beta 5:Gamma", the first item is the 5
    ''' characters after the colon at 1, giving "Alpha". Skipping the item and its trailing space
    ''' leaves "4:Beta 5:Gamma", and so on. When a line runs out before count items are read,
    ''' further lines are pulled through ReadAnotherLine.
    ''' </summary>
    Private Function ParseStringArray(ByVal attributeLine As String) As String()
        Dim valuesArrayCount As Integer
        Dim list As New List(Of String)
        Dim separatorAt As Integer, elementLength As Integer
        Dim index As Integer = 0
        separatorAt = attributeLine.IndexOf(" "c)
        elementLength = 0
        valuesArrayCount = Int32.Parse(attributeLine.Substring(index, (separatorAt - index)))
        Dim stringLength As Integer = 0
        Dim i As Integer = 0
        Dim tline As String = attributeLine.Substring(separatorAt + 1)
        While (i < valuesArrayCount)
            If i > 0 Then
                tline = ReadAnotherLine()
                If tline Is Nothing Then
                    Exit While
                End If
            End If
            index = 0
            While i < valuesArrayCount
                separatorAt = tline.IndexOf(":"c)
                If separatorAt < 0 Then
                    Exit While
                End If
                elementLength = Int32.Parse(tline.Substring(0, separatorAt))
                index = separatorAt + 1
                Dim s As String = tline.Substring(index, elementLength)
                list.Add(s)
                ' The extra 1 skips the space that WriteProperty puts before each item.
                index += elementLength + 1
                i += 1
                If index >= tline.Length Then
                    Exit While
                End If
                tline = tline.Substring(index)
            End While
        End While
        Return list.ToArray
    End Function

    ''' <summary>
    ''' Returns ctrl's client origin relative to the design form's client origin, using screen
    ''' coordinates. For example, with the form's client area at screen (200, 150) and the control's
    ''' at (260, 190), the result is (60, 40).
    ''' </summary>
    Public Function ControlPointToClient(ByVal ctrl As Control) As Point
        Dim form As Form = surface.DesignForm
        Dim formOrigin As Point
        Dim p1 As New Point(0, 0)

        formOrigin = form.PointToScreen(p1)
        Dim controlPoint As Point = ctrl.PointToScreen(New Point(0, 0))
        p1 = New Point(controlPoint.X - formOrigin.X, controlPoint.Y - formOrigin.Y)
        Return p1
    End Function

    ''' <summary>
    ''' Reverses ControlPointToClient: a point relative to the design form becomes a point in ctrl's
    ''' client coordinates. Without a design form, the point is returned unchanged.
    ''' </summary>
    Public Function ClientPointToControl(ByVal clientPoint As Point, ByVal ctrl As Control) As Point
        If surface.DesignForm IsNot Nothing Then
            Dim form As Form = surface.DesignForm
            Dim formOrigin As Point
            Dim p1 As New Point(0, 0)
            formOrigin = form.PointToScreen(p1)
            Dim controlPoint As New Point(clientPoint.X + formOrigin.X, clientPoint.Y + formOrigin.Y)
            Return ctrl.PointToClient(controlPoint)
        Else
            Return clientPoint
        End If
    End Function


    ''' <summary>
    ''' Reads "count len:value ..." for integers, splitting on spaces. The length before each colon
    ''' is parsed but the value is taken from everything after the colon, so "2 1:3 2:42" gives {3,
    ''' 42}. All words on a line are added, so a line with more words than the count yields a longer
    ''' array. Further lines are read while fewer than count values have been collected.
    ''' </summary>
    Private Function ParseIntegerArray(ByVal attributeLine As String) As Integer()
        Dim valuesArrayCount As Integer
        Dim list As New List(Of Integer)
        Dim separatorAt As Integer, elementLength As Integer
        Dim index As Integer = 0
        separatorAt = attributeLine.IndexOf(" "c)
        elementLength = 0
        valuesArrayCount = Int32.Parse(attributeLine.Substring(index, (separatorAt - index)))
        Dim wordCount As Integer = 0
        Dim i As Integer = 0
        Dim tline As String = attributeLine.Substring(separatorAt + 1)
        Dim sValues As String = tline.Substring(0)
        Dim words() As String = sValues.Split(New Char() {" "c}, System.StringSplitOptions.RemoveEmptyEntries)
        wordCount = words.Length

        While (i < valuesArrayCount)
            If i > 0 Then
                tline = ReadAnotherLine()
                If tline IsNot Nothing Then
                    sValues = tline.Substring(0)
                    words = sValues.Split(New Char() {" "c}, System.StringSplitOptions.RemoveEmptyEntries)
                    wordCount = words.Length
                End If
            End If
            For s As Integer = 0 To wordCount - 1
                separatorAt = words(s).IndexOf(":"c)
                elementLength = Int32.Parse(words(s).Substring(0, separatorAt))
                Dim value As Int32 = Int32.Parse(words(s).Substring(separatorAt + 1))
                list.Add(value)
                i += 1
            Next
        End While
        Return list.ToArray
    End Function

    ''' <summary>
    ''' Same layout and line handling as ParseIntegerArray, with each value parsed as a Double using
    ''' the current culture.
    ''' </summary>
    Private Function ParseDoubleArray(ByVal attributeLine As String) As Double()
        Dim valuesArrayCount As Integer
        Dim list As New List(Of Double)
        Dim separatorAt As Integer, elementLength As Integer
        Dim index As Integer = 0
        separatorAt = attributeLine.IndexOf(" "c)
        elementLength = 0
        valuesArrayCount = Int32.Parse(attributeLine.Substring(index, (separatorAt - index)))
        Dim wordCount As Integer = 0
        Dim i As Integer = 0
        Dim tline As String = attributeLine.Substring(separatorAt + 1)
        Dim sValues As String = tline.Substring(0)
        Dim words() As String = sValues.Split(New Char() {" "c}, System.StringSplitOptions.RemoveEmptyEntries)
        wordCount = words.Length

        While (i < valuesArrayCount)
            If i > 0 Then
                tline = ReadAnotherLine()
                If tline IsNot Nothing Then
                    sValues = tline.Substring(0)
                    words = sValues.Split(New Char() {" "c}, System.StringSplitOptions.RemoveEmptyEntries)
                    wordCount = words.Length
                End If
            End If
            For s As Integer = 0 To wordCount - 1
                separatorAt = words(s).IndexOf(":"c)
                elementLength = Int32.Parse(words(s).Substring(0, separatorAt))
                Dim value As Double = Double.Parse(words(s).Substring(separatorAt + 1))
                list.Add(value)
                i += 1
            Next
        End While
        Return list.ToArray
    End Function

    ''' <summary>
    ''' Same layout and line handling as ParseIntegerArray, with each value parsed as a Single using
    ''' the current culture.
    ''' </summary>
    Private Function ParseSingleArray(ByVal attributeLine As String) As Single()
        Dim valuesArrayCount As Integer
        Dim list As New List(Of Single)
        Dim separatorAt As Integer, elementLength As Integer
        Dim index As Integer = 0
        separatorAt = attributeLine.IndexOf(" "c)
        elementLength = 0
        valuesArrayCount = Int32.Parse(attributeLine.Substring(index, (separatorAt - index)))
        Dim wordCount As Integer = 0
        Dim i As Integer = 0
        Dim tline As String = attributeLine.Substring(separatorAt + 1)
        Dim sValues As String = tline.Substring(0)
        Dim words() As String = sValues.Split(New Char() {" "c}, System.StringSplitOptions.RemoveEmptyEntries)
        wordCount = words.Length

        While (i < valuesArrayCount)
            If i > 0 Then
                tline = ReadAnotherLine()
                If tline IsNot Nothing Then
                    sValues = tline.Substring(0)
                    words = sValues.Split(New Char() {" "c}, System.StringSplitOptions.RemoveEmptyEntries)
                    wordCount = words.Length
                End If
            End If
            For s As Integer = 0 To wordCount - 1
                separatorAt = words(s).IndexOf(":"c)
                elementLength = Int32.Parse(words(s).Substring(0, separatorAt))
                Dim value As Single = Single.Parse(words(s).Substring(separatorAt + 1))
                list.Add(value)
                i += 1
            Next
        End While
        Return list.ToArray
    End Function

    ''' <summary>
    ''' Builds a Font from a definition such as "12:8 BY 12,BOLD". The leading length is skipped,
    ''' the width (8) is parsed but not used in the Font, and the height (12) becomes the size in
    ''' pixels. The words after the comma are matched with Contains, so their order and separators
    ''' do not matter. KATAKANA selects character set 128 and any other flag sets a FontStyle bit.
    ''' </summary>
    Private Function ParseFontDefinition(ByVal attributeLine As String) As Font
        Dim fontWidth As Integer = 0
        Dim length As Integer = 0
        Dim fontHeight As Integer = 0
        Dim fontWeight As Integer = 400
        Dim bUnderline As Boolean = False
        Dim bItalic As Boolean = False
        Dim bBold As Boolean = False
        Dim bKatakana As Boolean = False
        Dim sFontDef As String = String.Empty
        Dim index As Integer = 0

        Dim separatorAt As Integer = attributeLine.IndexOf(":"c)
        length = Int32.Parse(attributeLine.Substring(0, separatorAt))
        sFontDef = attributeLine.Substring(separatorAt + 1)
        separatorAt = sFontDef.IndexOf(" BY ")
        fontWidth = Int32.Parse(sFontDef.Substring(0, separatorAt))
        index = separatorAt + 4
        separatorAt = sFontDef.IndexOf(",")
        If separatorAt < 0 Then
            fontHeight = Int32.Parse(sFontDef.Substring(index))
        Else
            fontHeight = Integer.Parse(sFontDef.Substring(index, separatorAt - index))
            sFontDef = sFontDef.Substring(separatorAt + 1)
            bUnderline = sFontDef.Contains("UNDERLINE")
            bBold = sFontDef.Contains("BOLD")
            bItalic = sFontDef.Contains("ITALIC")
            bKatakana = sFontDef.Contains("KATAKANA")

        End If
        Dim fs As FontStyle = FontStyle.Regular
        If bBold Then
            fs = fs Or FontStyle.Bold
        End If

        If bUnderline Then
            fs = fs Or FontStyle.Underline
        End If
        If bItalic Then
            fs = fs Or FontStyle.Italic
        End If
        Dim charSet As Byte = 0
        If bKatakana Then
            charSet = 128
        End If

        Dim ff As FontFamily

        ' Constructing a FontFamily throws when the family is not installed. In that case the
        ' generic sans serif family is used.
        Try
            ff = New FontFamily("FixedsysTTF")
        Catch ex As Exception
            ff = New FontFamily(GenericFontFamilies.SansSerif)
        End Try

        Return New Font(ff, fontHeight, fs, GraphicsUnit.Pixel, charSet)
    End Function

    ''' <summary>
    ''' Produces "width BY height" with optional flags after a comma, for example "8 BY 12,BOLD".
    ''' The width comes from CustomDrawing.FontWidth on the main window, and the height is font.Size
    ''' rounded to an Integer in the font's own unit. Flags are joined without separators, for
    ''' example "UNDERLINEBOLD", which ParseFontDefinition still splits because it tests each word
    ''' with Contains.
    ''' </summary>
    Private Function WriteFontDefinition(ByVal font As Drawing.Font) As String
        Dim fontw As Integer = CustomDrawing.FontWidth(My.Forms.MainForm.m_MainWindow, font)
        Dim fonth As Integer = CInt(font.Size)
        Dim isUnderline As Boolean = (font.Style And FontStyle.Underline) <> 0
        Dim isItalic As Boolean = (font.Style And FontStyle.Italic) <> 0
        Dim isBold As Boolean = (font.Style And FontStyle.Bold) <> 0
        Dim isKatakana As Boolean = font.GdiCharSet = 128
        Dim sDisplay As String = fontw.ToString(CultureInfo.InvariantCulture) + " BY " + fonth.ToString(CultureInfo.InvariantCulture)
        If isUnderline Or isItalic Or isBold Or isKatakana Then
            sDisplay += ","
            If isUnderline Then sDisplay += "UNDERLINE"
            If isItalic Then sDisplay += "ITALIC"
            If isBold Then sDisplay += "BOLD"
            If isKatakana Then sDisplay += "KATAKANA"
        End If
        Return sDisplay
    End Function

    ''' <summary>
    ''' ShowErrors - does not display anything.
    ''' </summary>
    ''' <param name="errors"></param>
    ''' <remarks></remarks>
    Private Sub ShowErrors(ByVal errors As List(Of String))
        ' do nothing.
    End Sub

    ''' <summary>
    ''' Maps the type names on WIDGET lines to the types ProcessWidget creates. Both constructors
    ''' replace this instance with the caller's dictionary.
    ''' </summary>
    Private m_types As New Dictionary(Of String, System.Type)(StringComparer.OrdinalIgnoreCase)
    Private root As IComponent
    Private host As IDesignerLoaderHost
    ''' <summary>
    ''' Widgets in serialization order. A widget's index here is the parent index written for its
    ''' children.
    ''' </summary>
    Private widgetIDs As New List(Of WidgetControl.IWidget)
    Private surface As HostSurface
    Private fileName As String
    ''' <summary>
    ''' One default instance per full type name, kept for the loader's lifetime. WriteProperty
    ''' compares against these to skip values left at their defaults.
    ''' </summary>
    Private defaultInstances As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Lower-case because the property filters compare lower-cased names. These values are carried
    ''' on the WIDGET line instead.
    ''' </summary>
    Private unwrittenProps As New List(Of String)(New String() {"name", "location", "size", "width", "height"})
    ''' <summary>
    ''' Widgets in the order their END lines were read; ProcessWidget resolves parent indexes
    ''' against this list.
    ''' </summary>
    Private widgets As List(Of WidgetControl.IWidget)
    Private dirty As Boolean = True
    Private unsaved As Boolean = False
    ''' <summary>
    ''' The text from the most recent Save, SaveAs or PerformFlush.
    ''' </summary>
    Private currentFile As String = String.Empty
    ''' <summary>
    ''' The strip height of the last pulldown menu read. It is set only when a pulldown menu
    ''' is read.
    ''' </summary>
    Dim m_pdmAdjust As Integer = 0
    ''' <summary>
    ''' Open only while ReadFile runs. Outside that, ReadAnotherLine returns an empty string.
    ''' </summary>
    Dim sr As TextReader = Nothing
End Class
