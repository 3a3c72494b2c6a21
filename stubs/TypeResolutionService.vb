''' <summary>
''' Mono stand-in. Mono's CodeDom deserializer, which Paste and Undo use, finds the types it
''' recreates only through an ITypeResolutionService, where .NET's falls back to the loaded
''' assemblies. This service looks a type name up in the assemblies loaded.
''' </summary>
Public Class TypeResolutionService
    Implements System.ComponentModel.Design.ITypeResolutionService

    Public Function GetAssembly(ByVal name As System.Reflection.AssemblyName) As System.Reflection.Assembly Implements System.ComponentModel.Design.ITypeResolutionService.GetAssembly
        Return GetAssembly(name, False)
    End Function

    Public Function GetAssembly(ByVal name As System.Reflection.AssemblyName, ByVal throwOnError As Boolean) As System.Reflection.Assembly Implements System.ComponentModel.Design.ITypeResolutionService.GetAssembly
        ' throwOnError has no effect in this stub: Assembly.Load throws whenever the assembly
        ' cannot be loaded, so this never returns Nothing, although the interface asks for Nothing
        ' when throwOnError is False.
        Return System.Reflection.Assembly.Load(name)
    End Function

    Public Function GetPathOfAssembly(ByVal name As System.Reflection.AssemblyName) As String Implements System.ComponentModel.Design.ITypeResolutionService.GetPathOfAssembly
        Return GetAssembly(name).Location
    End Function

    Public Overloads Function [GetType](ByVal name As String) As Type Implements System.ComponentModel.Design.ITypeResolutionService.GetType
        Return [GetType](name, False, False)
    End Function

    Public Overloads Function [GetType](ByVal name As String, ByVal throwOnError As Boolean) As Type Implements System.ComponentModel.Design.ITypeResolutionService.GetType
        Return [GetType](name, throwOnError, False)
    End Function

    Public Overloads Function [GetType](ByVal name As String, ByVal throwOnError As Boolean, ByVal ignoreCase As Boolean) As Type Implements System.ComponentModel.Design.ITypeResolutionService.GetType
        Dim t As Type = Type.GetType(name, False, ignoreCase)
        For Each a As System.Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
            If t Is Nothing Then t = a.GetType(name, False, ignoreCase)
        Next
        If t Is Nothing AndAlso throwOnError Then Throw New TypeLoadException(name)
        Return t
    End Function

    Public Sub ReferenceAssembly(ByVal name As System.Reflection.AssemblyName) Implements System.ComponentModel.Design.ITypeResolutionService.ReferenceAssembly
    End Sub
End Class
