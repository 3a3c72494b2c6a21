' Design-time support for a property grid, plus small value types that carry loosely typed
' parameters. Two converters turn string arrays and pen colours to and from text. Two drop-down
' editors let the user pick an enum member or one of 256 pen colours, and each keeps the editor
' service in a field so its selection handler can close the drop-down that EditValue opened.
' NumberOrString, Number and StringOrStringArray wrap a value together with the type it came from.
' Param_Value.SetValue unpacks those wrappers and plain values into typed fields, which the Float,
' Integer and Long accessors read back according to the recorded type.
Imports System.Text
Imports System.Drawing.Design
Imports System.Windows.Forms.Design
Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' Round-trips a String() through one comma-separated string: ConvertTo joins and ConvertFrom
''' splits. A comma inside an element comes back as two elements. An empty array becomes
''' String.Empty, which splits back into a one-element array holding an empty string.
''' </summary>
Public Class StringArrayTypeConverter
    Inherits TypeConverter

    ' Overrides the CanConvertTo method of TypeConverter.
    ' The ITypeDescriptorContext interface provides the context for the
    ' conversion. Typically, this interface is used at design time to 
    ' provide information about the design-time container.
    Public Overloads Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destinationType As Type) As Boolean
        If destinationType Is GetType(String) Then
            Return True
        End If
        Return MyBase.CanConvertTo(context, destinationType)
    End Function

    ' Overrides the CanConvertFrom method of TypeConverter.
    ' The ITypeDescriptorContext interface provides the context for the
    ' conversion. Typically, this interface is used at design time to 
    ' provide information about the design-time container.
    Public Overloads Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
        ' Every source type is reported as convertible, but ConvertFrom handles only strings, so
        ' anything else reaches the base converter.
        Return True
    End Function

    ' Overrides the ConvertTo method of TypeConverter.
    Public Overloads Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
        If destinationType Is GetType(String) AndAlso TypeOf value Is String() Then
            Dim sa As String() = CType(value, String())

            ' Create a StringBuilder object to hold the converted string.
            Dim builder As New StringBuilder()

            ' Iterate through the string array and concatenate its 
            ' members to the StringBuilder, separated by a comma.
            Dim str As String
            For Each str In sa
                ' For {"a","b"} the builder holds "a,b," after the loop, and the trim below leaves
                ' "a,b".
                builder.Append(str + ",")
            Next str

            ' If the StringBuilder is not empty, remove the last 
            ' comma from it.
            If builder.Length > 0 Then
                builder.Length -= 1
                Return builder.ToString()
            Else
                Return String.Empty
            End If
        End If
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

    ' Overrides the ConvertFrom method of TypeConverter.
    Public Overloads Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object) As Object
        Try
            If TypeOf value Is String Then
                ' Splitting keeps empty parts, so "a,,b" yields three elements with an empty
                ' middle one.
                Return value.ToString().Split(New [Char]() {","c})
            End If
        Catch ex As Exception
            ' An exception is shown in a message box, and then the base conversion below still
            ' runs; for ordinary non-string values the base converter throws
            ' NotSupportedException.
            MessageBox.Show(ex.Message)
        End Try
        Return MyBase.ConvertFrom(context, culture, value)
    End Function
End Class

''' <summary>
''' Drop-down editor that lists the member names of the edited value's enum type and returns the
''' member the user picks. The value must be a non-null enum instance, because its runtime type
''' supplies both the names and the field looked up afterwards.
''' </summary>
Public Class AliasUITypeEditor
    Inherits UITypeEditor

    ''' <summary>
    ''' Kept in a field so that the selection handler, which receives no provider, can close the
    ''' drop-down opened by EditValue.
    ''' </summary>
    Dim _editorService As IWindowsFormsEditorService

    Public Overloads Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
        Return UITypeEditorEditStyle.DropDown
    End Function

    Public Overloads Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
        _editorService = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)

        Dim optionsList As New ListBox()
        optionsList.SelectionMode = SelectionMode.One
        AddHandler optionsList.SelectedValueChanged, AddressOf OnListBoxSelectedValueChanged

        Dim name As String
        For Each name In [Enum].GetNames(value.[GetType]())
            optionsList.Items.Add(name)
        Next name

        ' DropDownControl blocks until the drop-down closes, either through the selection handler
        ' or because the user dismisses it; after a dismissal nothing is selected and the original
        ' value is returned unchanged.
        _editorService.DropDownControl(optionsList)

        If optionsList.SelectedItem Is Nothing Then
            Return value
        End If

        ' Enum members are public static fields, so reflection turns the selected name back into
        ' the member's value; GetValue ignores the instance argument for static fields.
        Return value.[GetType]().GetField(optionsList.SelectedItem.ToString()).GetValue(value)
    End Function

    Private Sub OnListBoxSelectedValueChanged(ByVal sender As [Object], ByVal e As System.EventArgs)
        _editorService.CloseDropDown()
    End Sub
End Class

''' <summary>
''' Drop-down editor that offers pens 0 to 255 as rows showing a number and a colour swatch. It
''' returns the swatch colour of the chosen row and paints the current colour as a filled rectangle
''' in the grid.
''' </summary>
Public Class PhysicalPenColorUITypeEditor
    Inherits UITypeEditor

    Dim _editorService As IWindowsFormsEditorService

    Public Overloads Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
        Return UITypeEditorEditStyle.DropDown
    End Function

    Public Overloads Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
        _editorService = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)

        Dim optionsList As New ListView()
        optionsList.View = View.Details
        optionsList.HeaderStyle = ColumnHeaderStyle.None
        optionsList.FullRowSelect = True
        optionsList.MultiSelect = False
        optionsList.Columns.Add("Name", 50)
        optionsList.Columns.Add("Color", 50)
        AddHandler optionsList.SelectedIndexChanged, AddressOf OnListViewSelectedIndexChanged

        Dim listViewItem As ListViewItem
        For i As Integer = 0 To 255
            listViewItem = New ListViewItem(i.ToString())
            ' Without this, the row's style overrides the sub-item and the swatch's BackColor
            ' would not show.
            listViewItem.UseItemStyleForSubItems = False
            listViewItem.SubItems.Add(" ")
            ' The colour stored on this swatch cell is the one returned later, so the result is
            ' whatever ScreenBuilderGetColor gave for that row number.
            listViewItem.SubItems(1).BackColor = WidgetSharedLibrary.ScreenBuilderGetColor(i)
            optionsList.Items.Add(listViewItem)
        Next

        _editorService.DropDownControl(optionsList)

        ' Dismissing the drop-down without a pick leaves the selection empty and keeps the old
        ' value. The list is disposed on both paths because a new one is built on every edit.
        If (optionsList.SelectedItems.Count = 0) Then
            optionsList.Dispose()
            Return value
        End If

        Dim picked As Color = optionsList.SelectedItems(0).SubItems(1).BackColor
        optionsList.Dispose()
        Return picked
    End Function

    Public Overrides ReadOnly Property IsDropDownResizable() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overloads Overrides Function GetPaintValueSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function

    Public Overloads Overrides Sub PaintValue(ByVal e As PaintValueEventArgs)
        ' DirectCast requires e.Value to be a boxed Color; a value of any other type throws
        ' InvalidCastException.
        Dim paintColor As Color = DirectCast(e.Value, Color)
        Using brush As New SolidBrush(paintColor)
            e.Graphics.FillRectangle(brush, e.Bounds)
        End Using
    End Sub

    Private Sub OnListViewSelectedIndexChanged(ByVal sender As [Object], ByVal e As System.EventArgs)
        _editorService.CloseDropDown()
    End Sub

    ''' <summary>
    ''' Adds no behaviour; the result is the base type name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return MyBase.ToString()
    End Function
End Class

''' <summary>
''' Shows pen colours as their pen number (ScreenBuilderGetPen) and reads integer strings back
''' through ScreenBuilderGetColor.
''' </summary>
Public Class ColorNameTypeConverter
    Inherits TypeConverter

    Sub New()
        MyBase.New()
    End Sub

    Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
        If (destinationType Is GetType(String)) AndAlso (value.GetType Is GetType(Color)) Then
            ' A colour that ScreenBuilderGetPen maps to 12 is shown as "12", formatted with the
            ' grid's culture.
            Dim pen As Integer = WidgetSharedLibrary.ScreenBuilderGetPen(DirectCast(value, Color))
            ' Colours that are no pen, and all other conversions, go to the base converter.
            If pen >= 0 Then
                Return pen.ToString(culture)
            End If
        End If
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

    ''' <summary>
    ''' Without this the grid takes no typed pen number.
    ''' </summary>
    Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
        If sourceType Is GetType(String) Then
            Return True
        End If
        Return MyBase.CanConvertFrom(context, sourceType)
    End Function

    Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
        Dim c As Integer
        ' Only text that parses as an Integer becomes a colour: "12" gives
        ' ScreenBuilderGetColor(12), while "12.5" or a colour name fails TryParse and goes to the
        ' base converter.
        If (value.GetType Is GetType(String) AndAlso Integer.TryParse(value.ToString, c)) Then
            Return WidgetSharedLibrary.ScreenBuilderGetColor(c)
        End If
        Return MyBase.ConvertFrom(context, culture, value)
    End Function
End Class
''' <summary>
''' A value that is either text or a number: m_t records which, m_s holds the text, and m_N holds
''' the numeric value that every comparison operator uses.
''' </summary>
<TypeConverterAttribute(GetType(NumberOrStringConverter))> _
Public Structure NumberOrString
    Private m_t As Type
    Private m_s As String
    Private m_N As Double

    Sub New(ByVal obj As Object)
        ' A string keeps its exact text and also stores its parsed number; text that does not
        ' parse leaves m_N at 0, because TryParse writes 0 on failure.
        If obj.GetType Is GetType(String) Then
            m_t = GetType(String)
            m_s = obj.ToString
            Double.TryParse(obj.ToString(), m_N)
        ElseIf obj.GetType Is GetType(NumberOrString) Then
            Dim other As NumberOrString = DirectCast(obj, NumberOrString)
            m_t = other.t
            m_N = other.n
            m_s = String.Copy(other.s)
        Else
            m_t = GetType(Double)
            ' Any other input is converted with CDbl and its text is fixed to one decimal, so 3 is
            ' stored as "3.0" and 2.46 as "2.5", while m_N keeps the unrounded value.
            m_s = CDbl(obj).ToString("F1")
            m_N = CDbl(obj)
        End If
        ' This second parse serves only as a check, because its result goes into a read-only
        ' property and is discarded. Text such as "abc" is therefore reported through Report_Error
        ' after being stored with m_N at 0.
        If Not Double.TryParse(obj.ToString(), n) Then
            Report_Error(Errors.WrongParamterType)
        End If
    End Sub
    ''' <summary>
    ''' Checks only whether the value's text parses as a Double; the value must not be Nothing,
    ''' since its ToString is called.
    ''' </summary>
    Public Shared Function IsValid(ByVal value As Object) As Boolean
        Dim temp As Double
        Return Double.TryParse(value.ToString(), temp)
    End Function
    Overrides Function ToString() As String
        Return s
    End Function
    ReadOnly Property t() As Type
        Get
            Return m_t
        End Get
    End Property
    ReadOnly Property s As String
        Get
            Return m_s
        End Get
    End Property
    ReadOnly Property n As Double
        Get
            Return m_N
        End Get
    End Property

    ''' <summary>
    ''' Equality and ordering look only at m_N, so the string "2" equals the number 2, and any
    ''' unparseable text equals 0.
    ''' </summary>
    Public Shared Operator =(ByVal object1 As NumberOrString, ByVal object2 As NumberOrString) As Boolean
        Return object1.m_N = object2.m_N
    End Operator

    Public Shared Operator <>(ByVal object1 As NumberOrString, ByVal object2 As NumberOrString) As Boolean
        Return object1.m_N <> object2.m_N
    End Operator

    Public Shared Operator <(ByVal object1 As NumberOrString, ByVal object2 As NumberOrString) As Boolean
        Return object1.m_N < object2.m_N
    End Operator

    Public Shared Operator >(ByVal object1 As NumberOrString, ByVal object2 As NumberOrString) As Boolean
        Return object1.m_N > object2.m_N
    End Operator

    Public Shared Operator >=(ByVal object1 As NumberOrString, ByVal object2 As NumberOrString) As Boolean
        Return object1.m_N >= object2.m_N
    End Operator

    Public Shared Operator <=(ByVal object1 As NumberOrString, ByVal object2 As NumberOrString) As Boolean
        Return object1.m_N <= object2.m_N
    End Operator
End Structure

''' <summary>
''' Parses any input's text as a Double and keeps Single, Short, Integer and Long copies of it. It
''' also keeps t, the input's runtime type, and s, which holds the original text for strings and the
''' Double's text otherwise.
''' </summary>
<TypeConverterAttribute(GetType(NumberConverter))> _
Public Structure Number
    Dim t As Type
    Dim s As String
    Dim d As Double
    Dim n As Single
    Dim i16 As Short
    Dim i32 As Integer
    Dim i64 As Long
    Sub New(ByVal obj As Object)
        t = obj.GetType
        ' Unparseable text leaves d at 0 and is reported through Report_Error, and construction
        ' still continues.
        If Not Double.TryParse(obj.ToString(), d) Then
            Report_Error(Errors.WrongParamterType)
        End If
        If t Is GetType(String) Then
            s = obj.ToString
        Else
            s = d.ToString
        End If
        Try
            ' Convert rounds half to even, so 2.5 gives 2 and 3.5 gives 4. The conversions run
            ' from widest to narrowest, and the first OverflowException ends the sequence with the
            ' narrower fields left at 0. For 100000, i64 and i32 are set but i16 stays 0; for
            ' 1E10, only n and i64 are set.
            n = Convert.ToSingle(d)
            i64 = Convert.ToInt64(d)
            i32 = Convert.ToInt32(d)
            i16 = Convert.ToInt16(d)
        Catch ex As Exception
        End Try
    End Sub
    Public Shared Function IsValid(ByVal value As Object) As Boolean
        Dim temp As Double
        Return Double.TryParse(value.ToString(), temp)
    End Function
    Overrides Function ToString() As String
        Return s
    End Function
End Structure

''' <summary>
''' Holds either one string in s or a string array in a, with t recording which. Any other input is
''' reported through Report_Error and leaves both fields empty, so ToString returns String.Empty.
''' </summary>
<TypeConverterAttribute(GetType(StringOrStringArrayConverter))> _
Public Structure StringOrStringArray
    Public t As Type
    Public s As String
    Public a() As String

    Sub New(ByVal value As Object)
        t = value.GetType
        If value.GetType Is GetType(String) Then
            s = value
        ElseIf value.GetType Is GetType(String()) Then
            a = value
        Else
            Report_Error(Errors.WrongParamterType)
        End If
    End Sub
    Overrides Function ToString() As String
        If t Is GetType(String) Then
            Return s
        ElseIf t Is GetType(String()) Then
            Dim v As StringBuilder = New StringBuilder()
            For Each it As String In a
                ' Each item gets a ", " prefix and the first prefix is removed afterwards:
                ' {"a","b"} builds ", a, b" and returns "a, b"; an empty array gives an empty
                ' string.
                v.Append(", " + it)
            Next
            If v.Length > 0 Then
                v.Remove(0, 2)
            End If
            Return v.ToString
        End If
        Return String.Empty
    End Function
End Structure

''' <summary>
''' A pair of real and imaginary parts, compared by exact Double equality of both parts.
''' </summary>
Public Structure Complex_Number
    Public r As Double
    Public i As Double

    Sub New(ByVal real As Double, ByVal imaginary As Double)
        r = real
        i = imaginary
    End Sub

    Overrides Function Equals(obj As Object) As Boolean
        If (obj.GetType IsNot GetType(Complex_Number)) Then
            Return False
        End If
        ' The argument is now typed Complex_Number, so this calls the typed overload below rather
        ' than recursing.
        Return Equals(DirectCast(obj, Complex_Number))
    End Function

    Public Overrides Function ToString() As String
        ' Invariant culture keeps the decimal point fixed, so (1.5, -2) always prints as "1.5 -2".
        Return r.ToString(CultureInfo.InvariantCulture) & " " & i.ToString(CultureInfo.InvariantCulture)
    End Function

    Public Overloads Function Equals(obj As Complex_Number) As Boolean
        If (obj.r <> r) OrElse (i <> obj.i) Then
            Return False
        End If

        Return True
    End Function

    Overrides Function GetHashCode() As Integer
        ' Equal values give equal hashes, as Equals requires; swapped parts such as (1, 2) and (2,
        ' 1) share one hash.
        Return (r.GetHashCode Xor i.GetHashCode)
    End Function

    Public Shared Operator =(cn1 As Complex_Number, cn2 As Complex_Number) As Boolean
        Return cn1.Equals(cn2)
    End Operator

    Public Shared Operator <>(cn1 As Complex_Number, cn2 As Complex_Number) As Boolean
        Return Not cn1.Equals(cn2)
    End Operator
End Structure

''' <summary>
''' Holds one parameter value of varying kind. SetValue stores the input in the field that matches
''' its kind and sets type, and the FloatValue, IntegerValue and LongValue accessors read it back
''' through type, converting where needed.
''' </summary>
Public Class Param_Value
    Private m_type As Type
    ''' <summary>
    ''' Which of these fields is meaningful depends on type; Integer, Long and Short inputs fill
    ''' intg, lng and flt together.
    ''' </summary>
    Public flt As Double
    Public intg As Integer
    Public lng As Long
    Public c As Complex_Number
    Public s As String
    Public a As [Array]
    Public f As Font
    Public wid As Short

    Public Sub New()
    End Sub

    Public Sub New(value As Object)
        SetValue(value)
    End Sub

    Public Property type() As Type
        Get
            Return m_type
        End Get
        Set(value As Type)
            m_type = value
        End Set
    End Property

    Public Sub SetValue(value As Object)
        ' type is first taken from the runtime type and then normalised by the Boolean, Short and
        ' wrapper branches.
        ' Fields are never cleared, so values from an earlier SetValue remain.
        type = value.GetType
        If type Is GetType(Boolean) Then
            ' A Boolean is stored as the Integer 1 or 0.
            type = GetType(Integer)
            If value Then
                intg = 1
            Else
                intg = 0
            End If
        ElseIf type Is GetType(Double) Then
            ' A Double fills only flt; the Integer and Long accessors round it when they read it.
            flt = value
        ElseIf type Is GetType(Integer) Then
            intg = value
            lng = value
            flt = value
        ElseIf type Is GetType(Long) Then
            lng = value
            ' A Long outside the Integer range gives intg the nearest Integer.
            intg = CInt(Math.Max(Integer.MinValue, Math.Min(Integer.MaxValue, lng)))
            flt = value
        ElseIf type Is GetType(Complex_Number) Then
            c = value
        ElseIf type Is GetType(Short) Then
            ' A Short is widened and recorded as Integer, so type reads Integer afterwards.
            type = GetType(Integer)
            intg = value
            lng = value
            flt = value
        ElseIf type Is GetType(String) Then
            s = TryCast(value, String)
        ElseIf type Is GetType(Integer()) Then
            ' Arrays are stored as they are in a and type stays the array type; the numeric
            ' accessors have no branch for array types and return 0.
            a = TryCast(value, Integer())
        ElseIf type Is GetType(String()) Then
            a = TryCast(value, String())
        ElseIf type Is GetType(Double()) Then
            a = TryCast(value, Double())
        ElseIf type Is GetType(Single()) Then
            a = TryCast(value, Single())
        ElseIf type Is GetType(NumberOrString()) Then
            ' The element kind is decided by the first item alone. If that item was built from a
            ' string, every item contributes its text; otherwise every item contributes its
            ' number. A mixed array such as {"x", 2} therefore yields {"x", "2.0"}. An empty array
            ' leaves a as it was.
            Dim items As NumberOrString() = value
            If items.Length > 0 Then
                If items(0).t Is GetType(String) Then
                    Dim l As List(Of String) = New List(Of String)()
                    For Each item As NumberOrString In items
                        l.Add(item.s)
                    Next item
                    a = l.ToArray
                Else
                    Dim l As List(Of Double) = New List(Of Double)()
                    For Each item As NumberOrString In items
                        l.Add(item.n)
                    Next item
                    a = l.ToArray
                End If
            End If
        ElseIf type Is GetType(Font) Then
            f = TryCast(value, Font)
        ElseIf type Is GetType(StringOrStringArray) Then
            ' If both fields are set, the array check runs second and wins.
            If DirectCast(value, StringOrStringArray).s IsNot Nothing Then
                type = GetType(String)
                s = DirectCast(value, StringOrStringArray).s
            End If
            If DirectCast(value, StringOrStringArray).a IsNot Nothing Then
                type = GetType(String())
                a = DirectCast(value, StringOrStringArray).a
            End If
        ElseIf type Is GetType(NumberOrString) Then
            If DirectCast(value, NumberOrString).t Is GetType(String) Then
                type = GetType(String)
                s = DirectCast(value, NumberOrString).s
            Else
                type = GetType(Double)
                flt = DirectCast(value, NumberOrString).n
            End If
        ElseIf type Is GetType(IntegerOrIntegerArray) Then
            ' Without an array, the wrapper is read as its single number, which is also copied to
            ' flt.
            If DirectCast(value, IntegerOrIntegerArray).a Is Nothing Then
                type = GetType(Integer)
                intg = DirectCast(value, IntegerOrIntegerArray).n
                flt = intg
            Else
                type = GetType(Integer())
                a = DirectCast(value, IntegerOrIntegerArray).a
            End If
        ElseIf type Is GetType(Number) Then
            ' The Number's own recorded type picks which of its copies to use, and any other
            ' original type, including String and Single, is kept only as text in s. Every numeric
            ' case is then recorded as Double so that FloatValue reads flt: a Number built from 5
            ' ends with intg 5, lng 5, flt 5.0 and type Double.
            Dim input_i32 As Integer = 0
            Dim input_i64 As Long = 0
            Me.s = DirectCast(value, Number).s
            Me.type = DirectCast(value, Number).t
            If type Is GetType(Double) Then
                flt = DirectCast(value, Number).d
                intg = DirectCast(value, Number).i32
                lng = DirectCast(value, Number).i64
            ElseIf type Is GetType(Short) Then
                input_i32 = DirectCast(value, Number).i16
                intg = input_i32
                lng = input_i32
                flt = Convert.ToDouble(input_i32)
            ElseIf type Is GetType(Integer) Then
                input_i32 = DirectCast(value, Number).i32
                intg = input_i32
                lng = input_i32
                flt = Convert.ToDouble(input_i32)
            ElseIf type Is GetType(Long) Then
                input_i64 = DirectCast(value, Number).i64
                flt = Convert.ToDouble(input_i64)
            Else
                type = GetType(String)
            End If
            If type IsNot GetType(String) Then
                Me.type = GetType(Double)
            End If
        End If
    End Sub

    Public ReadOnly Property FloatValue() As Double
        Get
            If type IsNot Nothing Then
                If type Is GetType(Double) Then
                    Return flt
                ElseIf type Is GetType(Integer) Then
                    Return intg
                ElseIf type Is GetType(Long) Then
                    Return lng
                ElseIf type Is GetType(String) Then
                    Dim result As Double = 0.0
                    If Double.TryParse(s, result) Then
                        Return result
                    End If
                End If
            End If
            ' Types with no branch above, such as arrays, Font or Complex_Number, and text that
            ' does not parse, reach this line; Nothing as a Double is 0.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property IntegerValue() As Integer
        Get
            If type IsNot Nothing Then
                If type Is GetType(Double) Then
                    ' CInt rounds half to even, so 2.5 gives 2; a value outside the Integer range
                    ' throws OverflowException.
                    Return CInt(flt)
                ElseIf type Is GetType(Integer) Then
                    Return intg
                ElseIf type Is GetType(Long) Then
                    ' CInt throws OverflowException for a Long outside the Integer range.
                    Return CInt(lng)
                ElseIf type Is GetType(String) Then
                    Dim result As Integer = 0
                    ' Integer.TryParse rejects decimals, so the text "2.5" gives 0 here, while
                    ' FloatValue gives 2.5.
                    If Integer.TryParse(s, result) Then
                        Return result
                    End If
                End If
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property LongValue() As Long
        Get
            If type IsNot Nothing Then
                If type Is GetType(Double) Then
                    ' CLng also rounds half to even, so 2.5 gives 2.
                    Return CLng(flt)
                ElseIf type Is GetType(Integer) Then
                    Return intg
                ElseIf type Is GetType(Long) Then
                    Return lng
                ElseIf type Is GetType(String) Then
                    Dim result As Long = 0
                    ' Text that is not a whole number, or that lies outside the Long range, falls
                    ' through and gives 0.
                    If Long.TryParse(s, result) Then
                        Return result
                    End If
                End If
            End If
            Return Nothing
        End Get
    End Property

End Class
