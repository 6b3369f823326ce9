Namespace Interfaces
    ''' <summary>
    ''' Controls a running operation.
    ''' </summary>
    Public Interface IOperationController
        Sub Cancel()
    End Interface
End Namespace
