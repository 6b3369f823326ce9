' Combines progress reporting with operation control, and adds flags for data corruption and
' cancel support.
Namespace Interfaces
    Public Interface ICancellableOperationProgress
        Inherits IOperationProgress, IOperationController

        ReadOnly Property IsDataCorrupted() As Boolean

        ReadOnly Property CancelSupported() As Boolean
    End Interface

End Namespace
