Namespace Interfaces
    ''' <summary>
    ''' SavePlayingItem returns this type, so a save in progress can be cancelled.
    ''' </summary>
    Public Interface ICancellableOperationProgress
        Inherits IOperationProgress

        Sub Cancel()
    End Interface

End Namespace
