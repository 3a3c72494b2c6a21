Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.ComponentModel.Design.Serialization
Imports System.Reflection.Emit
Imports System.Reflection
Imports System.Globalization

Public Class BPNameCreationService
    Implements INameCreationService

    Public Function CreateName(ByVal container As IContainer, ByVal dataType As Type) As String Implements System.ComponentModel.Design.Serialization.INameCreationService.CreateName

        Dim minimum As Integer = System.Int32.MaxValue
        Dim maximum As Integer = System.Int32.MinValue
        Dim matchCount As Integer = 0
        Dim comp As System.ComponentModel.Component
        Dim typeName As String = ""

        If (Nothing IsNot dataType) Then
            typeName = Me.GetTypeDisplayName(dataType)

            If (Not (container) Is Nothing) Then
                Dim components As ComponentCollection = container.Components

                For i As Integer = 0 To components.Count - 1
                    Dim number As Integer
                    comp = CType(components(i), Component)
                    ' Every component's name is counted, whatever its type, so the name given is
                    ' not one already in use.
                    Dim compName As String = comp.Site.Name
                    ' The prefix match ignores case, and only names whose remainder parses as
                    ' an integer are counted.
                    If (compName.StartsWith(typeName, StringComparison.OrdinalIgnoreCase) AndAlso Int32.TryParse(compName.Substring(typeName.Length), number)) Then
                        matchCount = matchCount + 1
                        If (number < minimum) Then
                            minimum = number
                        End If
                        If (number > maximum) Then
                            maximum = number
                        End If
                    End If
                Next
            End If
        End If


        ' With no matching names, or no type or container, numbering starts at 1.
        If (matchCount = 0) Then
            Return typeName + "1"
        End If

        ' When the lowest existing number is above 1, the number just below it is used: Panel3 and
        ' Panel5 give Panel2. Gaps between existing numbers are not filled: Panel1 and Panel3 give
        ' Panel4.
        If (minimum > 1) Then
            Return (typeName + (minimum - 1).ToString(CultureInfo.InvariantCulture))
        End If

        Return (typeName + (maximum + 1).ToString(CultureInfo.InvariantCulture))

    End Function


    Private Function GetTypeDisplayName(ByVal t As Type) As String
        Dim result As String = String.Empty

        'Some widgets (user controls) have their display name as part of the name.
        'So if the user has a panel, then it uses a prefix of Panel.
        'If the user drop down a pull down menu, then it uses the prefix of PullDownMenu.

        'Check to see if the type exposes a display name.
        'If it does, then use it.
        'If not, use the class name.

        Dim mi As MethodInfo = t.GetMethod("get_WidgetName")

        ' The getter is invoked with no instance, so it is read as a Shared property.
        If (Nothing IsNot mi) Then
            Return DirectCast(mi.Invoke(Nothing, Nothing), String)
        End If

        Return t.Name

    End Function

    Public Function IsValidName(ByVal name As String) As Boolean Implements System.ComponentModel.Design.Serialization.INameCreationService.IsValidName
        ' Every name is accepted.
        Return True
    End Function

    Public Sub ValidateName(ByVal name As String) Implements System.ComponentModel.Design.Serialization.INameCreationService.ValidateName
    End Sub

End Class
