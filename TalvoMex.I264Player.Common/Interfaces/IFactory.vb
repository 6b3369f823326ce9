' Generic factory contract whose CreateObject returns an instance of T.
Namespace Interfaces
    Public Interface IFactory(Of T)
        Function CreateObject() As T
    End Interface
End Namespace
