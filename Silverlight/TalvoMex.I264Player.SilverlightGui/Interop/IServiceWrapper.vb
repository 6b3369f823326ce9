' Declares a method that takes a service and returns another instance of the same type.
Namespace Interop
    Public Interface IServiceWrapper(Of T)
        Function GetWrappedService(realService As T) As T
    End Interface
End Namespace
