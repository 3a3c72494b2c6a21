''' <summary>
''' Mono stand-in. Mono's designer reads a control's own properties by name where .NET's does not:
''' its ParentControlDesigner sets "Parent", its ControlCodeDomSerializer (used by the undo engine
''' and by Copy and Cut) reads "Controls", and its grab handles read "Locked" and "Dock". The
''' widgets list only their own properties, and their designers remove "Locked", so on Mono placing,
''' serializing or selecting a widget throws. This filter runs the designer's own filter, then puts
''' back each Control property and the designer's "Locked" that is missing, hidden from the grid,
''' but for "Name": .NET's designer shows a Name row to rename a component, Mono's none.
''' </summary>
Public Class ControlsPropertyFilter
    Implements System.ComponentModel.Design.ITypeDescriptorFilterService

    Private m_inner As System.ComponentModel.Design.ITypeDescriptorFilterService

    Public Sub New(ByVal inner As System.ComponentModel.Design.ITypeDescriptorFilterService)
        m_inner = inner
    End Sub

    Public Function FilterAttributes(ByVal component As IComponent, ByVal attributes As IDictionary) As Boolean Implements System.ComponentModel.Design.ITypeDescriptorFilterService.FilterAttributes
        Return m_inner.FilterAttributes(component, attributes)
    End Function

    Public Function FilterEvents(ByVal component As IComponent, ByVal events As IDictionary) As Boolean Implements System.ComponentModel.Design.ITypeDescriptorFilterService.FilterEvents
        Return m_inner.FilterEvents(component, events)
    End Function

    Public Function FilterProperties(ByVal component As IComponent, ByVal properties As IDictionary) As Boolean Implements System.ComponentModel.Design.ITypeDescriptorFilterService.FilterProperties
        Dim result As Boolean = m_inner.FilterProperties(component, properties)
        If TypeOf component Is Control Then
            ' The control's own Name, which renames its site.
            If Not properties.Contains("Name") Then properties("Name") = TypeDescriptor.CreateProperty(component.GetType(), TypeDescriptor.GetProperties(component.GetType())("Name"), BrowsableAttribute.Yes)
            For Each pd As PropertyDescriptor In TypeDescriptor.GetProperties(GetType(Control))
                If Not properties.Contains(pd.Name) Then properties(pd.Name) = TypeDescriptor.CreateProperty(GetType(Control), pd, BrowsableAttribute.No)
            Next
            If Not properties.Contains("Locked") Then
                properties("Locked") = TypeDescriptor.CreateProperty(GetType(System.Windows.Forms.Design.ControlDesigner), "Locked", GetType(Boolean), BrowsableAttribute.No)
            End If
        End If
        Return result
    End Function
End Class
