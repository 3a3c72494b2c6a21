''' <summary>
''' Lets the property grid show a NumberOrString as its text and read one back from text.
''' </summary>
Public Class NumberOrStringConverter
    Inherits TypeConverter

    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
        Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
    End Function

    Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object) As Object
        If TypeOf value Is String Then Return New NumberOrString(value)
        Return MyBase.ConvertFrom(context, culture, value)
    End Function

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
        If destinationType Is GetType(String) AndAlso TypeOf value Is NumberOrString Then
            Dim text As String = value.ToString()
            If text Is Nothing Then text = String.Empty
            Return text
        End If
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function
End Class

''' <summary>
''' Lets the property grid show a Number as its text and read one back from numeric text.
''' </summary>
Public Class NumberConverter
    Inherits TypeConverter

    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
        Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
    End Function

    Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object) As Object
        If TypeOf value Is String Then
            If Not Number.IsValid(value) Then Throw New ArgumentException(String.Format("'{0}' is not a number.", value))
            Return New Number(value)
        End If
        Return MyBase.ConvertFrom(context, culture, value)
    End Function

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
        If destinationType Is GetType(String) AndAlso TypeOf value Is Number Then
            Dim text As String = value.ToString()
            If text Is Nothing Then text = String.Empty
            Return text
        End If
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function
End Class

''' <summary>
''' Shows a StringOrStringArray as its text, the elements joined by ", ". Text read back with a
''' comma in it becomes an array of the trimmed parts, other text a single string.
''' </summary>
Public Class StringOrStringArrayConverter
    Inherits TypeConverter

    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
        Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
    End Function

    Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object) As Object
        If TypeOf value Is String Then
            Dim text As String = DirectCast(value, String)
            If text.Contains(",") Then
                Dim parts() As String = text.Split(","c)
                For i As Integer = 0 To parts.Length - 1
                    parts(i) = parts(i).Trim()
                Next
                Return New StringOrStringArray(parts)
            End If
            Return New StringOrStringArray(text)
        End If
        Return MyBase.ConvertFrom(context, culture, value)
    End Function

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
        If destinationType Is GetType(String) AndAlso TypeOf value Is StringOrStringArray Then Return value.ToString()
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function
End Class

''' <summary>
''' Holds either one integer (n) or an integer array (a). When t has not been set, it follows from
''' which of the two is held.
''' </summary>
Public Structure IntegerOrIntegerArray
    Public n As Integer
    Public a() As Integer
    Private m_t As Type

    Public Property t As Type
        Get
            If m_t IsNot Nothing Then Return m_t
            If a Is Nothing Then Return GetType(Integer)
            Return GetType(Integer())
        End Get
        Set(ByVal value As Type)
            m_t = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        If t Is GetType(Integer()) AndAlso a IsNot Nothing Then Return String.Join(", ", a)
        Return n.ToString(CultureInfo.CurrentCulture)
    End Function
End Structure
