''' <summary>
''' Carries a replacement MplayerProcess to event handlers, with a writable Processed flag that
''' starts False so a handler can mark the swap as handled for the code that raised the event.
''' </summary>
Friend Class HotSwapEventArgs
    Inherits EventArgs

    Private _newProcess As MplayerProcess
    Private _processed As Boolean = False

    Public ReadOnly Property NewProcess() As MplayerProcess
        Get
            Return _newProcess
        End Get
    End Property

    Public Sub New(ByVal newProcess As MplayerProcess)
        _newProcess = newProcess
    End Sub

    Public Property Processed() As Boolean
        Get
            Return _processed
        End Get
        Set(ByVal value As Boolean)
            _processed = value
        End Set
    End Property
End Class
