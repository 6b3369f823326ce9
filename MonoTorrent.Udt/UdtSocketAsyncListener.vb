Imports UDT

Friend Class AcceptedSocketEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' The handler of AcceptedSocket receives the connection and must close it or hand it on.
    ''' </summary>
    Public ReadOnly Property Socket As UDTSocket

    Public Sub New(socket As UDTSocket)
        Me.Socket = socket
    End Sub
End Class

''' <summary>
''' Accepts the connections of a listening UDT socket through its asynchronous mode and raises
''' AcceptedSocket for each; CriticalError tells that it stopped accepting. Dispose closes the
''' socket.
''' </summary>
Friend Class UdtSocketAsyncListener
    Implements IDisposable

    Private ReadOnly _socket As UDTSocket
    ''' <summary>
    ''' Set before the socket is closed, so the failing accept that closing causes is not reported.
    ''' </summary>
    Private _disposed As Boolean

    Public Event AcceptedSocket As EventHandler(Of AcceptedSocketEventArgs)
    Public Event CriticalError As EventHandler(Of ErrorEventArgs)

    Public Sub New(socket As UDTSocket)
        _socket = socket
    End Sub

    Public Sub Start()
        ' Asynchronous mode must be on before the first BeginAccept.
        _socket.AsyncMode = True
        BeginAccept()
    End Sub

    Private Sub BeginAccept()
        Try
            ' One accept is pending at a time; OnAccept starts the next.
            _socket.BeginAccept(AddressOf OnAccept, Nothing)
        Catch ex As Exception
            OnError(ex)
        End Try
    End Sub

    Private Sub OnAccept(ar As IAsyncResult)
        Dim socket As UDTSocket
        Try
            ' After a failure no further accept is started, so CriticalError is the last event.
            socket = _socket.EndAccept(ar)
        Catch ex As Exception
            OnError(ex)
            Return
        End Try
        ' The next accept is queued before handlers run, so a slow handler doesn't leave the
        ' socket without one pending.
        BeginAccept()
        RaiseEvent AcceptedSocket(Me, New AcceptedSocketEventArgs(socket))
    End Sub

    Private Sub OnError(ex As Exception)
        If Not _disposed Then
            RaiseEvent CriticalError(Me, New ErrorEventArgs(ex))
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _disposed = True
        _socket.Close()
    End Sub

End Class
