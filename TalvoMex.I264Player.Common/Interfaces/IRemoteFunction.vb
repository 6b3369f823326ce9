' Disposable remote call wrappers: IRemoteInvoker runs with a state object, and IRemoteFunction
' also returns a result.
Namespace Interfaces
    Public Interface IRemoteInvoker
        Inherits IDisposable
        Sub Invoke(state As Object)
    End Interface

    Public Interface IRemoteFunction
        Inherits IDisposable
        Function Invoke(state As Object) As Object
    End Interface

End Namespace
