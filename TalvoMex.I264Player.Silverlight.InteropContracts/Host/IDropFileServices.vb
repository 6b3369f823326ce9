' Host contract that switches drop handling through Enabled and publishes each drop's strings
' through OnDrop.
Namespace Host

    Public Interface IDropFileServices
        Property Enabled() As Boolean

        ReadOnly Property OnDrop() As IObservable(Of IEnumerable(Of String))

    End Interface
End Namespace
