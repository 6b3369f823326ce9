''' <summary>
''' Immutable event data that records an exit code, a reason text and a signal text, all given once
''' to the constructor. It is serializable, so it can be copied across application domain
''' boundaries.
''' </summary>
<Serializable()> _
Friend Class ExceptionallyExitedEventArgs
    Inherits EventArgs

    Private _exitCode As Int32
    Private _exitReason As String
    Private _signal As String

    Public Sub New(ByVal exitCode As Int32, ByVal exitReason As String, ByVal signal As String)
        _exitCode = exitCode
        _exitReason = exitReason
        _signal = signal
    End Sub

    Public ReadOnly Property ExitCode() As Int32
        Get
            Return _exitCode
        End Get
    End Property

    Public ReadOnly Property ExitReason() As String
        Get
            Return _exitReason
        End Get
    End Property

    Public ReadOnly Property Signal() As String
        Get
            Return _signal
        End Get
    End Property
End Class
