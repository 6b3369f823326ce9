Namespace Interfaces

    ''' <summary>
    ''' Failure is reported through two separate events, Error and OperationError, each with its own
    ''' argument type.
    ''' </summary>
    Public Interface IOperationProgress

        ReadOnly Property Progress() As Double

        Event OperationComplete As EventHandler

        ''' <summary>
        ''' Failures arrive through this event, with the exception carried in
        ''' UnhandledExceptionEventArgs.
        ''' </summary>
        Event [Error] As EventHandler(Of UnhandledExceptionEventArgs)

        ''' <summary>
        ''' FileLength, PercentCompleted and WipReceivedData match members of the same names and
        ''' types on IMediaDataReceiver.
        ''' </summary>
        ReadOnly Property FileLength() As Long

        ReadOnly Property PercentCompleted() As Double

        ReadOnly Property TargetFileName() As String

        ReadOnly Property TransferSpeed() As Integer

        ReadOnly Property WipReceivedData() As UInt64

        ''' <summary>
        ''' Separate from Error, this event carries OperationErrorEventArgs.
        ''' </summary>
        Event OperationError As EventHandler(Of OperationErrorEventArgs)
    End Interface

End Namespace
