Namespace Interfaces

    Public Interface IOperationProgress

        ReadOnly Property Progress() As Double

        Event OperationComplete As EventHandler

        ''' <summary>
        ''' Failures arrive through this event, with the exception carried in
        ''' UnhandledExceptionEventArgs.
        ''' </summary>
        Event [Error] As EventHandler(Of UnhandledExceptionEventArgs)
    End Interface

End Namespace
