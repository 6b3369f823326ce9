' Keeps a long-lived TCP link to a rendezvous server and uses short UDT datagram exchanges with
' that server to set up peer connections through NAT. A timer drives KeepAlive, which either
' writes one byte on the link or rebuilds it with InitKeepAliveConnection, backing off after
' failures. A rebuilt link reports the local address and UDT port, then starts a chain of
' asynchronous fixed-size reads. Server connection requests go to the thread pool, are
' acknowledged over a fresh datagram socket and answered by InitiateConnection, which is also the
' last step of the outgoing TryNatTraverse. _keepaliveClient is only replaced or cleared under
' _syncRoot, and Dispose sets a flag that the next timer tick checks.
Imports System.Text
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets

Imports UDTSocket = UDT.UDTSocket

Namespace NatTraversal

    Public Class NatTraversalClient
        Implements IDisposable

        ''' <summary>
        ''' Every message on the TCP link is exactly this many bytes. ReadCallback keeps reading
        ''' until a buffer of this size is full.
        ''' </summary>
        Private Const SERVER_MESSAGE_SIZE As Integer = 10
        ''' <summary>
        ''' Milliseconds that CreateDgramSocket sets as the receive timeout, so each blocking
        ''' Receive on a datagram socket waits at most 10 s.
        ''' </summary>
        Private Const RECEIVE_TIMEOUT As Integer = 10000
        ''' <summary>
        ''' The inner loop runs while trial &lt;= 2, starting from 0, so each port gets three
        ''' connect attempts.
        ''' </summary>
        Private Const CONNECTION_TRIALS_PER_PORT As Integer = 2
        ''' <summary>
        ''' Ports tried are remoteEP.Port and remoteEP.Port + 1, so one InitiateConnection starts at
        ''' most 2 * 3 = 6 attempts.
        ''' </summary>
        Private Const PORT_TRIALS As Integer = 2
        ''' <summary>
        ''' 60,000 ms is the normal tick period and also the base value for the backoff in
        ''' KeepAlive.
        ''' </summary>
        Private Const KEEPALIVE_INTERVAL As Integer = 60 * 1000

        ''' <summary>
        ''' Runs KeepAlive. KeepAlive disposes it itself on the first tick after Dispose.
        ''' </summary>
        Private _timer As Timer
        Private _keepaliveClient As TcpClient
        ''' <summary>
        ''' Address of the TCP keepalive link and the peer of every datagram socket.
        ''' </summary>
        Private _serverEP As IPEndPoint
        Private ReadOnly _syncRoot As Object = New Object()
        ''' <summary>
        ''' Set only by Dispose(Boolean). KeepAlive reads it to stop the timer.
        ''' </summary>
        Private disposedValue As Boolean = False

        ''' <summary>
        ''' Runs once per process and raises the worker-thread ceiling by 50, because each
        ''' InitiateConnection blocks pool threads with several delegate BeginInvoke connects at
        ''' once.
        ''' </summary>
        Shared Sub New()
            ' Some usage scenarios require a lot of threads, so increase their maximum count
            Dim workerThreads As Integer, completionPortThreads As Integer
            ThreadPool.GetMaxThreads(workerThreads, completionPortThreads)
            ThreadPool.SetMaxThreads(workerThreads + 50, completionPortThreads)
        End Sub

        ''' <summary>
        ''' Rejects Nothing, because the endpoint is needed both for the TCP link and for every
        ''' datagram exchange.
        ''' </summary>
        Public Sub New(serverEndPoint As IPEndPoint)
            If serverEndPoint Is Nothing Then
                Throw New ArgumentNullException("serverEndPoint", "serverEndPoint is null.")
            End If

            _serverEP = serverEndPoint
            ' A due time of 0 makes the first KeepAlive run immediately. _keepaliveClient is still
            ' Nothing then, so that first tick opens the connection. The timer starts once _timer
            ' is set, which that tick changes.
            _timer = New Timer(AddressOf KeepAlive, Nothing, Timeout.Infinite, KEEPALIVE_INTERVAL)
            _timer.Change(0, KEEPALIVE_INTERVAL)
        End Sub

        ''' <summary>
        ''' If a link exists, a one-byte write that succeeds ends the tick without changing the
        ''' schedule. Otherwise the link is torn down and reconnected. The period resets to 60 s on
        ''' success and doubles on failure: 60,000, 120,000, 240,000, 480,000, then capped at
        ''' 600,000 ms.
        ''' </summary>
        Private Sub KeepAlive(state As Object)
            ' After Dispose, the first tick releases the timer and never reconnects.
            If disposedValue Then
                _timer.Dispose()
                _timer = Nothing
                Return
            End If

            ' A Static local in an instance method keeps its value per instance across ticks, so
            ' the backoff builds up between failures.
            Static interval As Integer = KEEPALIVE_INTERVAL

            SyncLock _syncRoot
                ' Send keepalive message to the server

                If _keepaliveClient IsNot Nothing Then
                    Try
                        ' A single zero byte is the whole keepalive message.
                        _keepaliveClient.GetStream().WriteByte(0)

                        Return
                    Catch ex As Exception

                    End Try
                End If

                ' Reached when there was no link or the write threw. Clearing first makes sure a
                ' failed link is closed before a new one is opened.
                Me.DisposeKeepAliveConnection()

                Try
                    ' In case of keepalive connection error, try to recreate keepalive connection
                    InitKeepAliveConnection(_serverEP)

                    ' Once connection is restored, get back to default interval
                    interval = KEEPALIVE_INTERVAL
                Catch ex As Exception
                    ' If error occurs subsequently increase polling interval exponentially, up to 10 minutes
                    interval = Math.Min(600000, interval * 2)
                End Try

                ' Both the due time and the period are set, so the next tick waits the full
                ' backed-off interval.
                _timer.Change(interval, interval)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Opens the link and sends 6 bytes: the 4 address bytes of the local TCP endpoint, then
        ''' the UDT port as a UShort in BitConverter byte order, which follows platform endianness.
        ''' It then starts reading. Any failure closes the client and rethrows, so KeepAlive doubles
        ''' its interval.
        ''' </summary>
        Private Sub InitKeepAliveConnection(serverEndPoint As IPEndPoint)
            ' Create client and connect to server
            ' Send local endpoint information so that server is able to relay it to its peers

            SyncLock _syncRoot
                Dim client = New Sockets.TcpClient()
                Try
                    client.NoDelay = True
                    client.Connect(serverEndPoint)

                    Dim stream = client.GetStream()
                    ' Writes exactly 4 bytes, which is the whole address only for IPv4.
                    stream.Write(CType(client.Client.LocalEndPoint, IPEndPoint).Address.GetAddressBytes(), 0, 4)
                    stream.Write(BitConverter.GetBytes(CType(UdtSocketManager.LocalPort, UShort)), 0, 2)

                    ' Reading starts before the field is set. An exception thrown here still
                    ' closes the client in the Catch.
                    BeginReadMessage(stream)
                Catch
                    client.Close()
                    Throw
                End Try

                ' Assigned only after the connect, the header write and BeginRead have all
                ' succeeded.
                _keepaliveClient = client
            End SyncLock
        End Sub

        ''' <summary>
        ''' Each message gets its own buffer, so the next read cannot overwrite a message that is
        ''' still being processed.
        ''' </summary>
        Private Sub BeginReadMessage(stream As IO.Stream)
            ' Asynchronous signaling so that server can send data to its clients

            Dim buffer = New Byte(SERVER_MESSAGE_SIZE - 1) {}
            stream.BeginRead(buffer, 0, SERVER_MESSAGE_SIZE, AddressOf ReadCallback, _
                             New ReadState() With {.Stream = stream, .Buffer = buffer, .BytesRead = 0})
        End Sub

        ''' <summary>
        ''' Collects one 10-byte message across as many reads as needed. For example, a first read
        ''' of 4 bytes sets BytesRead to 4, and the follow-up read asks for 6 bytes at offset 4. A
        ''' zero-byte read or an exception ends this chain with no further reads on the stream.
        ''' </summary>
        Private Sub ReadCallback(ar As IAsyncResult)
            Dim state As ReadState = DirectCast(ar.AsyncState, ReadState)
            Dim bytes As Integer

            ' Receive data until all requested bytes are received
            Try
                bytes = state.Stream.EndRead(ar)

                If bytes = 0 Then
                    ' If disposed then return
                    ' else connection is likely broken so try restoring connection thru KeepAlive() function call
                    If disposedValue Then
                        Return
                    Else
                        Return
                    End If
                End If
            Catch ex As Exception
                If disposedValue Then
                    Return
                Else
                    Return
                End If
            End Try

            state.BytesRead += bytes

            ' A short read re-posts for exactly the remaining bytes, reusing the same state
            ' object.
            If state.BytesRead < state.Buffer.Length Then
                state.Stream.BeginRead(state.Buffer, state.BytesRead, state.Buffer.Length - state.BytesRead, _
                        AddressOf ReadCallback, state)

                Return
            Else
                ' Take more data from the stream as message is ready to proceed, and it will be asynchronous anyway
                ' and processed by another thread
                BeginReadMessage(state.Stream)
            End If

            ProcessServerMessage(New NatTraversalMessage(state.Buffer, 0, state.Buffer.Length))
        End Sub

        ''' <summary>
        ''' Only ConnectionRequestReceived leads to any work. It is queued because handling it
        ''' blocks on a receive of up to 10 s and on connect attempts. Every other code is ignored.
        ''' </summary>
        Private Sub ProcessServerMessage(message As NatTraversalMessage)
            Select Case message.MessageCode
                Case Messages.ConnectionRequestReceived
                    ThreadPool.QueueUserWorkItem( _
                        New WaitCallback(AddressOf ProcessConnectionRequestReceivedMessage), message)
                    Exit Select
                Case Messages.ConnectionRequired
                    Exit Select
                Case Messages.Failed
                    Exit Select
                Case Messages.PairNotFound
            End Select
        End Sub

        ''' <summary>
        ''' Sends Acknowledge for the requesting peer's endpoint over a new datagram socket, then
        ''' waits for one reply. On OK it starts incoming-mode connects to that peer. The socket
        ''' returned here is unused, because incoming sockets are delivered through
        ''' AsyncCheckIncomingConnections. Errors end the attempt silently, and Finally always
        ''' closes the datagram socket.
        ''' </summary>
        Private Sub ProcessConnectionRequestReceivedMessage(state As Object)
            Dim message As NatTraversalMessage = DirectCast(state, NatTraversalMessage)

            ' Create new socket for each request to keep code clean.
            ' Extra code complexity and performance boost is not tangible here, so we'll stick to the first approach 
            Dim dgramSocket As UDTSocket = Nothing

            Try
                dgramSocket = Me.CreateDgramSocket()
                dgramSocket.Connect(_serverEP)
                NatTraversalMessage.Send(dgramSocket, Messages.Acknowledge, message.EndPoint)

                Dim buffer = New Byte(NatTraversalMessage.MAX_MESSAGE_LENGTH - 1) {}
                Dim bytes = dgramSocket.Receive(buffer, NatTraversalMessage.MAX_MESSAGE_LENGTH, SocketFlags.None)
                Dim responseMessage = New NatTraversalMessage(buffer, 0, bytes)

                Select Case responseMessage.MessageCode
                    Case Messages.OK
                        ' With isIncomingRequest True, every successful socket is passed on to
                        ' CheckIncomingConnections inside InitiateConnection.
                        InitiateConnection(message.EndPoint, True)
                        Exit Select
                    Case Messages.Failed
                        Exit Select
                End Select
            Catch ex As TimeoutException

            Catch ex As Exception

            Finally
                If dgramSocket IsNot Nothing Then
                    dgramSocket.Close()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Asks the server to broker a connection to remoteEP and then reads replies in a loop.
        ''' TryPrivateEndPoint leads to a direct connect to the peer's private endpoint, which is
        ''' returned if it succeeds. If it fails, the failure is reported and the loop reads the
        ''' next reply. ConnectionAccepted hands off to InitiateConnection. Failed, any other code,
        ''' a timeout or any error gives Nothing.
        ''' </summary>
        Public Function TryNatTraverse(remoteEP As Net.IPEndPoint) As UDTSocket
            Dim dgramSocket As UDTSocket = Nothing

            Try
                dgramSocket = CreateDgramSocket()
                dgramSocket.Connect(_serverEP)
                NatTraversalMessage.Send(dgramSocket, Messages.Request, remoteEP)

                Dim buffer As Byte()
                Dim bytesReceived As Integer
                Dim responseMessage As NatTraversalMessage

                ' Receive server messages until a message other than TryPrivateEndPoint is got
                Do
                    buffer = New Byte(NatTraversalMessage.MAX_MESSAGE_LENGTH - 1) {}
                    bytesReceived = dgramSocket.Receive(buffer, 0, NatTraversalMessage.MAX_MESSAGE_LENGTH, SocketFlags.None)
                    responseMessage = New NatTraversalMessage(buffer, 0, bytesReceived)

                    Select Case responseMessage.MessageCode
                        Case Messages.TryPrivateEndPoint
                            Dim privateSocket As UDTSocket = Nothing

                            Try
                                privateSocket = UdtSocketManager.CreateSocket()
                                privateSocket.Connect(responseMessage.EndPoint)

                                ' If this code is reached then we are lucky.
                                ' Both peers behind private network -> NAT network so no need for NAT traversal
                                Return privateSocket
                            Catch ex As Exception
                                If privateSocket IsNot Nothing Then
                                    privateSocket.Close()
                                End If

                                ' The report and every later reply go through a replacement socket
                                ' bound to the same local port.
                                dgramSocket.Close()
                                dgramSocket = CreateDgramSocket()
                                dgramSocket.Connect(_serverEP)
                                NatTraversalMessage.Send(dgramSocket, Messages.PrivateEndPointFailed, remoteEP)
                            End Try
                        Case Messages.ConnectionAccepted

                            ' The endpoint in the server's reply is the one used for the connect
                            ' attempts, not remoteEP.
                            Return InitiateConnection(responseMessage.EndPoint, False)
                        Case Messages.Failed

                            Return Nothing
                        Case Else

                            Return Nothing
                    End Select
                Loop While True
            Catch ex As TimeoutException
            Catch ex As Exception
            Finally
                ' Runs on every exit, including successful returns. Only the returned connection
                ' socket outlives the call.
                If dgramSocket IsNot Nothing Then
                    dgramSocket.Close()
                End If
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' Connects to remoteEP by starting asynchronous DoConnect calls and waiting up to 500 ms
        ''' for each one. In outgoing mode a registered processor also captures any inbound
        ''' connection from the remote address, and whichever succeeds first wins. In incoming mode
        ''' every successful socket is collected for CheckIncomingConnections. Leftover attempts are
        ''' drained with EndInvoke before the method returns.
        ''' </summary>
        Private Function InitiateConnection(remoteEP As IPEndPoint, isIncomingRequest As Boolean) As UDTSocket
            Dim connectDelegate As DoConnectDelegate = AddressOf DoConnect
            Dim i As Integer = 0
            Dim activeConnections As New List(Of IAsyncResult)()
            Dim result As UDTSocket = Nothing
            Dim processor As NatTraversalConnectionProcessor = Nothing
            ' Exists only in incoming mode. Every Add is guarded by isIncomingRequest, so Nothing
            ' is never used.
            Dim potentialConnections As List(Of UDTSocket) = (If(isIncomingRequest, New List(Of UDTSocket)(), Nothing))

            If Not isIncomingRequest Then
                ' Registered before the first attempt, so an inbound connection that arrives while
                ' the attempts are running is captured.
                processor = New NatTraversalConnectionProcessor(remoteEP.Address)
            End If

            Do
                ' With remote port 5000 the targets are 5000, then 5001.
                Dim targetEndPoint As New IPEndPoint(remoteEP.Address, remoteEP.Port + i)
                Dim trial As Integer = 0

                Do
                    Dim ar As IAsyncResult = (connectDelegate.BeginInvoke(targetEndPoint, Nothing, Nothing))

                    activeConnections.Add(ar)

                    ' Stops waiting early if the processor has already captured an inbound socket,
                    ' even when this attempt has not finished.
                    If _
                        ar.AsyncWaitHandle.WaitOne(500, True) _
                        OrElse (processor IsNot Nothing AndAlso processor.HasSocket) Then
                        ' Can be False when the wait ended only because the processor holds a
                        ' socket. The attempt then stays in activeConnections.
                        If ar.IsCompleted Then
                            activeConnections.Remove(ar)
                            result = connectDelegate.EndInvoke(ar)

                            If isIncomingRequest AndAlso result IsNot Nothing Then
                                potentialConnections.Add(result)
                            End If
                        End If

                        If processor IsNot Nothing AndAlso result Is Nothing Then
                            result = processor.GetSocket()
                        End If

                        If result IsNot Nothing Then
                            Exit Do
                        End If
                    End If

                    trial += 1
                Loop While trial <= CONNECTION_TRIALS_PER_PORT

                If result IsNot Nothing Then
                    Exit Do
                End If

                i += 1

                ' Sweeps attempts that finished after their own wait timed out. The j -= 1 offsets
                ' the index shift caused by Remove, so the following j += 1 checks the element
                ' that moved into slot j.
                Dim j As Integer = 0

                While j < activeConnections.Count
                    Dim ar As IAsyncResult = activeConnections(j)

                    If ar.IsCompleted Then
                        activeConnections.Remove(ar)
                        j -= 1

                        result = connectDelegate.EndInvoke(ar)

                        If result IsNot Nothing Then
                            If isIncomingRequest Then
                                potentialConnections.Add(result)
                            Else
                                ' Outgoing mode keeps the first successful socket it finds.
                                Exit While
                            End If
                        End If
                    End If
                    j += 1
                End While

                If result IsNot Nothing Then
                    Exit Do
                End If

                If Not isIncomingRequest AndAlso processor IsNot Nothing Then
                    result = processor.GetSocket()

                    If result IsNot Nothing Then
                        Exit Do
                    End If
                End If
            Loop While i < PORT_TRIALS

            ' EndInvoke blocks until each outstanding attempt finishes, so no connect keeps
            ' running after return. A result that has since dropped is disposed. Outgoing mode
            ' closes extra sockets, while incoming mode collects them all.
            For Each ar As IAsyncResult In activeConnections
                Dim socket As UDTSocket = connectDelegate.EndInvoke(ar)

                If result IsNot Nothing AndAlso (Not result.Connected) Then
                    result.Dispose()
                    result = Nothing
                End If

                ' In incoming mode result is overwritten for every drained attempt, so the value
                ' returned is the last one, which may be Nothing.
                If result Is Nothing OrElse isIncomingRequest Then
                    result = socket

                    If isIncomingRequest AndAlso result IsNot Nothing Then
                        potentialConnections.Add(result)
                    End If
                ElseIf socket IsNot Nothing Then
                    socket.Close()
                    socket = Nothing
                End If
            Next

            If processor IsNot Nothing Then
                Thread.Sleep(600)
                ' It seems that it takes some time for ports to shy off from NAT routers.
                ' Experiments show that there may be some lag between connection arrival to TCP listener and UDP port being closed.
                ' In experiments it was taking like 500 ms for port to shy off from NAT router, so this issue should not arise often.

                If result Is Nothing Then
                    result = processor.GetSocket()
                Else
                    processor.DisposeSocket()
                End If

                ' After this the listener manager should no longer route connections here. Any
                ' still reaching Process are closed because _unregistered is True.
                processor.Unregister()
            End If

            If isIncomingRequest AndAlso potentialConnections.Count > 0 Then
                AsyncCheckIncomingConnections(potentialConnections)
            End If

            Return result
        End Function

        Private Sub AsyncCheckIncomingConnections(sockets As IList(Of UDTSocket))

            ThreadPool.QueueUserWorkItem( _
                New WaitCallback(AddressOf CheckIncomingConnections), sockets)
        End Sub

        ''' <summary>
        ''' Runs up to 10 rounds about 100 ms apart, roughly 1 s in all, and drops sockets that are
        ''' no longer connected. When exactly one remains at the start of a round, it is delivered
        ''' on this thread. If none remain, nothing is delivered. If several are still connected
        ''' after 10 rounds, each one is delivered in its own work item.
        ''' </summary>
        Private Sub CheckIncomingConnections(state As Object)
            Dim sockets = DirectCast(state, IList(Of UDTSocket))
            Dim count = 0

            Do
                ' Checked before sleeping, so a list that starts with one socket is delivered with
                ' no delay.
                If sockets.Count = 1 Then
                    ' If any valid connection is found then return as we have consumed one of the possible expensive "goodies"
                    CallConnectionCallback(sockets(0))
                    Return
                End If

                Thread.Sleep(100)

                Dim i As Integer = 0

                ' The body runs before the condition. The list is never empty here, because the
                ' caller passes a non-empty list and an emptied list returns below.
                Do
                    If Not sockets(i).Connected Then
                        sockets(i).Dispose()
                        sockets.RemoveAt(i)
                    Else
                        i += 1
                    End If
                Loop While i < sockets.Count

                If sockets.Count = 0 Then
                    Return
                End If

                count += 1
            Loop While count < 10

            ' If we are here then successfully established connection was not achieved neither ConnectionRequest was fired
            ' So try registering incoming connection manually. Connections will time out after 10 seconds.

            For Each s As UDTSocket In sockets
                Me.AsyncCallConnectionCallback(s)
            Next
        End Sub

        Private Sub AsyncCallConnectionCallback(socket As UDTSocket)
            ThreadPool.QueueUserWorkItem( _
                New WaitCallback(AddressOf CallConnectionCallback), socket)
        End Sub

        Private Sub CallConnectionCallback(state As Object)
            ' Hands the socket to UdtSocketListenerManager.ProcessConnection.
            UdtSocketListenerManager.ProcessConnection(DirectCast(state, UDTSocket))
        End Sub

        ''' <summary>
        ''' Runs on a pool thread through BeginInvoke. It waits 100 ms after Connect before checking
        ''' Connected. It catches every exception, so a failed attempt comes back as Nothing with
        ''' its socket closed.
        ''' </summary>
        Private Shared Function DoConnect(remoteEP As Net.IPEndPoint) As UDTSocket
            Dim result As UDTSocket = Nothing

            Try
                result = UdtSocketManager.CreateSocket()
                result.Connect(remoteEP)
                Thread.Sleep(100)

                If Not result.Connected Then
                    result.Dispose()
                    Return Nothing
                End If

                Return result

            Catch ex As Exception
                If result IsNot Nothing Then
                    result.Close()
                End If

                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Binds to UdtSocketManager.LocalPort, the same port InitKeepAliveConnection reports to
        ''' the server. The receive timeout bounds each server reply wait to 10 s.
        ''' </summary>
        Private Function CreateDgramSocket() As UDTSocket
            Dim dgramSocket = New UDTSocket(AddressFamily.InterNetwork, SocketType.Dgram)
            UdtSocketManager.SetSocketOptions(dgramSocket)
            dgramSocket.ReceiveTimeOut = RECEIVE_TIMEOUT
            dgramSocket.Bind(New IPEndPoint(System.Net.IPAddress.Any, UdtSocketManager.LocalPort))

            Return dgramSocket
        End Function

        ''' <summary>
        ''' Does nothing when there is no link. Errors from closing the stream are ignored so that
        ''' the client is still closed and cleared.
        ''' </summary>
        Private Sub DisposeKeepAliveConnection()
            SyncLock _syncRoot
                If _keepaliveClient Is Nothing Then
                    Return
                End If

                Try
                    _keepaliveClient.GetStream().Close()
                Catch ex As Exception
                End Try

                _keepaliveClient.Close()
                _keepaliveClient = Nothing
            End SyncLock
        End Sub

        ''' <summary>
        ''' Carries the stream, the buffer and the byte count from one BeginRead callback to the
        ''' next.
        ''' </summary>
        Private Class ReadState
            Public Stream As IO.Stream
            Public Buffer As Byte()
            Public BytesRead As Integer
        End Class

        ''' <summary>
        ''' Filters connections through UdtSocketListenerManager while an outgoing
        ''' InitiateConnection runs. Process claims any socket from the desired address by returning
        ''' True, and returns False for other addresses. Only the first claimed socket is kept. Its
        ''' owner takes it with GetSocket or closes it with DisposeSocket.
        ''' </summary>
        Private Class NatTraversalConnectionProcessor
            Private _syncRoot As Object = New Object()
            Private _desiredIP As Net.IPAddress
            Private _socket As UDTSocket
            Private _unregistered As Boolean = False

            Public Sub New(desiredIP As Net.IPAddress)
                _desiredIP = desiredIP
                UdtSocketListenerManager.RegisterProcessor(New UdtSocketProcessor(AddressOf Process))
            End Sub

            Private Function Process(socket As UDTSocket) As Boolean
                SyncLock _syncRoot
                    If Not DirectCast(socket.RemoteEndPoint, IPEndPoint).Address.Equals(_desiredIP) Then
                        Return False
                    End If

                    ' A duplicate arrival, or one after unregistering or DisposeSocket, is closed
                    ' but still reported as handled.
                    If _socket Is Nothing AndAlso (Not _unregistered) Then
                        _socket = socket
                    Else
                        socket.Close()
                    End If
                End SyncLock
                Return True
            End Function

            ''' <summary>
            ''' Read without the lock. InitiateConnection polls it only to end a wait early.
            ''' </summary>
            Public ReadOnly Property HasSocket As Boolean
                Get
                    Return _socket IsNot Nothing
                End Get
            End Property

            Public Sub Unregister()
                _unregistered = True
                ' Passes a delegate for the same Process method on this same instance as the one
                ' registered in the constructor.
                UdtSocketListenerManager.UnregisterProcessor(New UdtSocketProcessor(AddressOf Process))
            End Sub

            ''' <summary>
            ''' Take-and-clear hand-off: the caller owns the returned socket, and a second call
            ''' returns Nothing until another socket is captured.
            ''' </summary>
            Public Function GetSocket() As UDTSocket
                Dim result As UDTSocket

                SyncLock _syncRoot
                    result = _socket
                    _socket = Nothing
                End SyncLock

                Return result
            End Function

            ''' <summary>
            ''' Also sets _unregistered, so any later arrival is closed by Process instead of being
            ''' stored.
            ''' </summary>
            Public Sub DisposeSocket()
                SyncLock _syncRoot
                    _unregistered = True

                    If _socket IsNot Nothing Then
                        _socket.Close()
                        _socket = Nothing
                    End If
                End SyncLock
            End Sub
        End Class

        ''' <summary>
        ''' Lets DoConnect run asynchronously through BeginInvoke and EndInvoke.
        ''' </summary>
        Private Delegate Function DoConnectDelegate(remoteEP As IPEndPoint) As UDTSocket

#Region "IDisposable Support"
        ''' <summary>
        ''' Acts only on the first call: it sets the flag and closes the keepalive link. The timer
        ''' is released by the next KeepAlive tick.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                Me.disposedValue = True

                If disposing Then
                    ' Managed resources are disposed of here
                    Me.DisposeKeepAliveConnection()
                End If

                ' Unmanaged resources should be released here
            End If
        End Sub

        ''' <summary>
        ''' Releases managed resources and skips finalization.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
    End Class

End Namespace
