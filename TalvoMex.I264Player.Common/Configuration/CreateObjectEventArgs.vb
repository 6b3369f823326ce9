Imports Newtonsoft.Json.Serialization

Namespace Configuration
''' <summary>
''' Passed to HookedDefaultContractResolver.CreateObject handlers when Json.NET needs a new object.
''' A handler sets CreatedObject to supply an existing instance; leaving it Nothing falls back to
''' the contract's default creator.
''' </summary>
Friend Class CreateObjectEventArgs
    Inherits EventArgs

    Private _createdObject As Object
    Private _contract As JsonObjectContract

    Public Sub New(ByVal contract As JsonObjectContract)
        If contract Is Nothing Then
            Throw New ArgumentNullException("contract", "contract is nothing.")
        End If

        _contract = contract
    End Sub

    Public ReadOnly Property Contract() As JsonObjectContract
        Get
            Return _contract
        End Get
    End Property

    Public Property CreatedObject() As Object
        Get
            Return _createdObject
        End Get
        Set(ByVal value As Object)
            _createdObject = value
        End Set
    End Property
End Class
End Namespace
