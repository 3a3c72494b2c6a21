''' <summary>
''' Turns the selected components into a store and back, which the designer's Copy, Cut and Paste
''' commands use.
''' </summary>
Public Class DesignerSerializationService
    Implements System.ComponentModel.Design.Serialization.IDesignerSerializationService

    ''' <summary>
    ''' The provider is kept, not the service, so the service is looked up again on each use.
    ''' </summary>
    Private m_serviceProvider As IServiceProvider

    Public Sub New(ByVal serviceProvider As IServiceProvider)
        m_serviceProvider = serviceProvider
    End Sub

    Private ReadOnly Property SerializationService() As System.ComponentModel.Design.Serialization.ComponentSerializationService
        Get
            ' Asks the provider anew on each access. If the provider has no
            ' ComponentSerializationService, this returns Nothing.
            Return CType(m_serviceProvider.GetService(GetType(System.ComponentModel.Design.Serialization.ComponentSerializationService)), System.ComponentModel.Design.Serialization.ComponentSerializationService)
        End Get
    End Property

    Public Function Serialize(ByVal objects As ICollection) As Object Implements System.ComponentModel.Design.Serialization.IDesignerSerializationService.Serialize
        ' One store is created for the whole call, and each object in the collection is written
        ' into it.
        Dim store As System.ComponentModel.Design.Serialization.SerializationStore = SerializationService.CreateStore()
        ' Leaving Using closes the store. Once closed, nothing more can be added to it, and it is
        ' ready to be deserialized.
        Using store
            For Each o As Object In objects
                SerializationService.Serialize(store, o)
            Next
        End Using
        Return store
    End Function

    Public Function Deserialize(ByVal serializationData As Object) As ICollection Implements System.ComponentModel.Design.Serialization.IDesignerSerializationService.Deserialize
        ' The argument must be a store made by Serialize above. Any other type fails the cast.
        Return SerializationService.Deserialize(CType(serializationData, System.ComponentModel.Design.Serialization.SerializationStore))
    End Function
End Class
