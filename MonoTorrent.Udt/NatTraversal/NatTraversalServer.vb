' Runs a rendezvous server that listens for both TCP and UDT connections on one port. TCP clients
' stay connected so the server can push them a ConnectionRequestReceived notice, while each
' accepted UDT message socket carries one request. A Request or PrivateEndPointFailed aimed at a
' registered TCP client is parked as a ConnectionRequest, keyed by the requester's endpoint. A
' later Acknowledge from the target matches it and answers both sides with ConnectionAccepted and
' OK, and a timer sweeps requests left unanswered. Each shared collection is guarded by locking
' the collection itself, and when a pending list and its map are both held, the map is locked
' first.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Imports UDT

Namespace NatTraversal
    Partial Public Class NatTraversalServer
        Implements IDisposable

        ''' <summary>
        ''' Record of one TCP-registered client: the addresses and port it is found by, its open
        ''' connection, and the ConnectionRequests that target it, so that its disconnection can
        ''' close those requesters' sockets.
        ''' </summary>
        Private Class ConnectedClient
            Public PrivateAddress As IPAddress
            Public PublicAddress As IPAddress
            Public Port As UInt16
            Public Client As TcpClient
            Public Stream As Stream
            ''' <summary>
            ''' Shared with ConnectionRequest, which adds itself on construction and removes itself
            ''' on Dispose, always under a lock on this list.
            ''' </summary>
            Public Requests As List(Of ConnectionRequest)

            Public Sub New()
                Requests = New List(Of ConnectionRequest)()
            End Sub

            ''' <summary>
            ''' The null checks let this run on a partly filled record; it leaves _connectedClients
            ''' and Requests untouched.
            ''' </summary>
            Public Sub CloseConnection()
                If Stream IsNot Nothing Then
                    Stream.Close()
                End If
                If Client IsNot Nothing Then
                    Client.Close()
                End If
            End Sub
        End Class

        ''' <summary>
        ''' A requester's UDT socket held open until the target acknowledges or the request ages
        ''' out, together with the target's endpoint and record. Constructing it registers it in the
        ''' target's Requests and disposing it unregisters it, so that list holds only live
        ''' requests.
        ''' </summary>
        Private Class ConnectionRequest
            Implements IDisposable

            Private _requestSocket As UDTSocket
            Private _destinationEndPoint As IPEndPoint
            Private _destInfo As ConnectedClient

            Private _connectionTime As DateTime
            ''' <summary>
            ''' Set when the socket has been handed to SendMessageAsync, which closes it after
            ''' sending, so Dispose must not close it while that send is still pending.
            ''' </summary>
            Private _requestSocketInvalidated As Boolean

            Public ReadOnly Property ConnectionTime As DateTime
                Get
                    Return Me._connectionTime
                End Get
            End Property

            Public ReadOnly Property DestinationEndPoint As IPEndPoint
                Get
                    Return _destinationEndPoint
                End Get
            End Property

            Public ReadOnly Property RequestSocket As UDTSocket
                Get
                    Return Me._requestSocket
                End Get
            End Property

            Public Sub New(destinationEndPoint As IPEndPoint, requestSocket As UDTSocket, destInfo As ConnectedClient)
                ' Local time stamp that GarbageCollect compares against DateTime.Now to age the
                ' request.
                Me._connectionTime = DateTime.Now

                Me._requestSocket = requestSocket
                Me._destinationEndPoint = destinationEndPoint
                Me._destInfo = destInfo

                ' Locked because OnClientDisconnect walks this same list from another thread.
                SyncLock _destInfo.Requests
                    _destInfo.Requests.Add(Me)
                End SyncLock
            End Sub

            Public Sub InvalidateRequestSocket()
                _requestSocketInvalidated = True
            End Sub

#Region "IDisposable Support"
            Private disposedValue As Boolean = False ' To detect redundant calls

            ' IDisposable
            Protected Overridable Sub Dispose(disposing As Boolean)
                ' The flag makes a second Dispose a no-op, so the socket close and the list
                ' removal happen at most once.
                If Not Me.disposedValue Then
                    If disposing Then
                        ' Dispose managed resources.
                        If Not _requestSocketInvalidated Then
                            ' Closing an invalidated socket here would abort the
                            ' ConnectionAccepted send still under way on it.
                            RequestSocket.Close()
                        End If
                        SyncLock _destInfo.Requests
                            _destInfo.Requests.Remove(Me)
                        End SyncLock
                    End If

                    Me.disposedValue = True
                End If
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                ' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
                Me.Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub
#End Region

        End Class

        ''' <summary>
        ''' Number of bytes read from every new TCP connection before it is handed on.
        ''' </summary>
        Private Const IPV4_ENDPOINT_SIZE As Int32 = 6
        ''' <summary>
        ''' Passed unchanged as the input buffer of the SIO_KEEPALIVE_VALS IOControl call.
        ''' </summary>
        Private Shared ReadOnly KEEPALIVE_VALUE As Byte() = {1, 0, 0, 0, &H60, &HEA, 0, 0, &H10, &H27, 0, 0}
        ''' <summary>
        ''' Shared scratch buffer, used as the IOControl output buffer and as the target of the
        ''' disconnect-detection reads; its contents are never inspected.
        ''' </summary>
        Private Shared _dummyBuffer As Byte() = New Byte(65535) {}
        Private Const SIO_KEEPALIVE_VALS As Int32 = &H98000004
        ''' <summary>
        ''' Requests older than this are swept, and the sweep also runs at this interval, so a
        ''' request can live nearly twice as long. For example, a request made 0.1 s after a sweep
        ''' is 59.9 s old at the next sweep and survives, then is removed at the one after, about
        ''' 120 s in.
        ''' </summary>
        Private Const MAX_REQUEST_SECONDS As Int32 = 60
        ''' <summary>
        ''' In milliseconds; used as the TCP send timeout, the first TCP read timeout and the UDT
        ''' receive timeout.
        ''' </summary>
        Private Const CONNECTION_TIMEOUT As Int32 = 10000

        Private WithEvents _udtListener As UdtSocketAsyncListener
        Private _tcpListener As TcpListener
        Private _connectedClients As Dictionary(Of IPEndPoint, ConnectedClient)
        ''' <summary>
        ''' Keyed by the requester's endpoint as the server sees it; each list holds that
        ''' requester's outstanding requests in arrival order.
        ''' </summary>
        Private _pendingConnectionRequests As Dictionary(Of IPEndPoint, LinkedList(Of ConnectionRequest))
        Private _port As Integer
        Private _garbageCollectTimer As Timer
        ''' <summary>
        ''' Lets GarbageCollect skip a timer tick while an earlier sweep is still running, instead
        ''' of stacking up sweeps.
        ''' </summary>
        Private _garbageCollectLock As Object

        Private disposedValue As Boolean

        Public Sub New(port As Integer)
            Me._connectedClients = New Dictionary(Of IPEndPoint, ConnectedClient)()
            Me._pendingConnectionRequests = New Dictionary(Of IPEndPoint, LinkedList(Of ConnectionRequest))()
            Me._garbageCollectLock = New Object()
            Me.disposedValue = False

            Me._port = port

            SetupUdtListener()
            SetupTcpListener()

            ' Both the first due time and the period are MAX_REQUEST_SECONDS * 1000 ms, and the
            ' timer starts only after both listeners are up.
            Me._garbageCollectTimer = New Timer(
                Sub() GarbageCollect(),
                Nothing,
                MAX_REQUEST_SECONDS * 1000,
                MAX_REQUEST_SECONDS * 1000)
        End Sub

        Private Sub SetupUdtListener()
            ' Message sockets, as the clients' (NatTraversalClient.CreateDgramSocket): UDT refuses a
            ' connection between a message socket and a stream socket.
            Dim socket As New UDTSocket(AddressFamily.InterNetwork, SocketType.Dgram)
            UdtSocketManager.SetSocketOptions(socket)
            socket.Bind(New IPEndPoint(IPAddress.Any, _port))
            ' The backlog of 100 matches the TCP listener's.
            socket.Listen(100)

            ' Assigning the WithEvents field hooks AcceptedSocket and CriticalError to the new
            ' listener, which is why a rebuilt listener keeps feeding ProcessRequest.
            _udtListener = New UdtSocketAsyncListener(socket)
            _udtListener.Start()
        End Sub

        Private Sub SetupTcpListener()
            _tcpListener = New TcpListener(New IPEndPoint(IPAddress.Any, _port))
            _tcpListener.Start(100)
            ' The listener travels as the async state, so the callback ends the accept on the same
            ' listener object that began it.
            _tcpListener.BeginAcceptTcpClient(AddressOf ProcessTcpConnection, _tcpListener)
        End Sub

        ''' <summary>
        ''' Accept callback. A new accept is armed before this client is set up, so other clients
        ''' can connect meanwhile. The outer Catch stops a setup failure for one client from
        ''' escaping onto the thread pool.
        ''' </summary>
        Private Sub ProcessTcpConnection(ar As IAsyncResult)
            Try
                Dim listener As TcpListener = CType(ar.AsyncState, TcpListener)
                Dim tcpClient As TcpClient
                Try
                    tcpClient = listener.EndAcceptTcpClient(ar)
                Catch e As ObjectDisposedException
                    ' ObjectDisposedException after Dispose means shutdown; without the flag set
                    ' it means the listener was lost, so a fresh one is built on the same port.
                    If Me.disposedValue Then
                        Return
                    End If

                    SetupTcpListener()
                    Return
                Catch
                    ' Any other accept error keeps the current listener and simply waits for the
                    ' next client.
                    _tcpListener.BeginAcceptTcpClient(AddressOf ProcessTcpConnection, _tcpListener)
                    Return
                End Try

                _tcpListener.BeginAcceptTcpClient(AddressOf ProcessTcpConnection, _tcpListener)

                tcpClient.NoDelay = True
                tcpClient.SendTimeout = CONNECTION_TIMEOUT
                ' Keep-alive probes let an idle, long-lived control connection be noticed when the
                ' peer has gone.
                tcpClient.Client.IOControl(SIO_KEEPALIVE_VALS, KEEPALIVE_VALUE, _dummyBuffer)

                Dim networkStream As NetworkStream = tcpClient.GetStream()

                ' Asks for IPV4_ENDPOINT_SIZE bytes within CONNECTION_TIMEOUT and passes the
                ' resulting getter, with this client and its stream, to
                ' ProcessTcpConnectionCompleted.
                Utils.ReadBytesFromStreamAsync(
                    networkStream,
                    IPV4_ENDPOINT_SIZE,
                    CONNECTION_TIMEOUT,
                    Sub(getter) ProcessTcpConnectionCompleted(tcpClient, networkStream, getter))
            Catch
            End Try
        End Sub

        Private Sub GarbageCollect()
            ' Non-blocking entry: if a sweep already holds the lock, this tick returns at once.
            If Not Monitor.TryEnter(_garbageCollectLock) Then
                Return
            End If

            Try
                Dim lists As IEnumerable(Of LinkedList(Of ConnectionRequest))
                SyncLock _pendingConnectionRequests
                    ' A snapshot of the lists, so the map lock is not held while each list is
                    ' walked and new requests can still be registered.
                    lists = _pendingConnectionRequests.Values.ToList()
                End SyncLock

                For Each connectionRequestsList As LinkedList(Of ConnectionRequest) In lists
                    SyncLock connectionRequestsList
                        ' The count and the next node are taken before any removal, so unlinking
                        ' the current node cannot break the walk.
                        Dim listCount As Integer = connectionRequestsList.Count
                        Dim node As LinkedListNode(Of ConnectionRequest) = connectionRequestsList.First

                        For i As Integer = 0 To listCount - 1
                            Dim currentNode As LinkedListNode(Of ConnectionRequest) = node
                            node = node.Next

                            If (DateTime.Now - currentNode.Value.ConnectionTime).TotalSeconds > MAX_REQUEST_SECONDS Then
                                ' Dispose closes the requester's socket, unless it was
                                ' invalidated, and unregisters the request from the target's
                                ' Requests.
                                currentNode.Value.Dispose()
                                connectionRequestsList.Remove(currentNode)
                            End If
                        Next
                    End SyncLock
                Next

                ' Lists left empty are dropped, so requesters that are gone leave no entry behind.
                SyncLock _pendingConnectionRequests
                    ' ToList avoids changing the dictionary while enumerating it. A list that
                    ' gained a request after the snapshot is non-empty here and is kept.
                    For Each pair In _pendingConnectionRequests.Where(Function(p) p.Value.Count = 0).ToList()
                        _pendingConnectionRequests.Remove(pair.Key)
                    Next
                End SyncLock
            Finally
                Monitor.[Exit](_garbageCollectLock)
            End Try
        End Sub

        ''' <summary>
        ''' Read loop on a registered client's stream whose only job is to detect disconnection:
        ''' data lands in _dummyBuffer and is dropped. A zero-byte read is an orderly close, and any
        ''' read error is treated the same way.
        ''' </summary>
        Private Sub OnTcpConnectionReadComplete(ar As IAsyncResult)
            Dim info As ConnectedClient = DirectCast(ar.AsyncState, ConnectedClient)
            Try
                If info.Stream.EndRead(ar) = 0 Then
                    OnClientDisconnect(info)
                    Return
                End If

                info.Stream.BeginRead(_dummyBuffer, 0, _dummyBuffer.Length, AddressOf OnTcpConnectionReadComplete, ar.AsyncState)
            Catch
                OnClientDisconnect(info)
            End Try
        End Sub

        Private Sub OnClientDisconnect(info As ConnectedClient)
            ' The key is rebuilt from PublicAddress and Port to find this client's entry in
            ' _connectedClients.
            Dim endPoint As New IPEndPoint(info.PublicAddress, CInt(info.Port))

            ' After Dispose the collections have been cleared and set to Nothing, so there is
            ' nothing left to update.
            If Me.disposedValue Then
                Return
            End If

            SyncLock _connectedClients
                _connectedClients.Remove(endPoint)
            End SyncLock

            SyncLock info.Requests
                For Each request As ConnectionRequest In info.Requests
                    ' Requesters waiting on this client lose their sockets; their
                    ' ConnectionRequest objects stay in the pending lists until an Acknowledge or
                    ' the sweep takes them out.
                    request.RequestSocket.Close()
                Next
                info.Requests.Clear()
            End SyncLock

            info.Stream.Close()
            info.Client.Close()
        End Sub

        ''' <summary>
        ''' Sends one encoded message on a UDT socket. The callback, if any, gets Nothing on success
        ''' or the exception on failure, and on failure the socket is closed first. A send that
        ''' reports zero bytes counts as a failure, and closeConnectionAfterSent closes the socket
        ''' only after a successful send.
        ''' </summary>
        Private Sub SendMessageAsync(
                socket As UDTSocket,
                msg As NatTraversalMessage,
                closeConnectionAfterSent As Boolean,
                callback As Action(Of Exception))
            If socket Is Nothing Then
                Throw New ArgumentNullException("socket", "socket is nothing.")
            End If

            If msg Is Nothing Then
                Throw New ArgumentNullException("msg", "msg is nothing.")
            End If

            ' One failure path for both a synchronous throw from Encode or BeginSend and an error
            ' in the completion.
            Dim onFailure = Sub(ex As Exception)
                                Try
                                    socket.Close()
                                Catch
                                End Try

                                If callback IsNot Nothing Then
                                    callback(ex)
                                End If
                            End Sub

            Try
                Dim buffer As Byte() = msg.Encode()
                socket.BeginSend(
                    buffer,
                    0,
                    buffer.Length,
                    Sub(ar)
                        Try
                            Dim sent As Integer = socket.EndSend(ar)
                            If sent = 0 Then
                                Throw New IOException("Can't send message.")
                            End If

                            If closeConnectionAfterSent Then
                                socket.Close()
                            End If
                        Catch ex As Exception
                            onFailure(ex)
                            Return
                        End Try

                        ' Outside the Try, so an exception thrown by the callback is not mistaken
                        ' for a send failure and does not run onFailure.
                        If callback IsNot Nothing Then
                            callback(Nothing)
                        End If
                    End Sub, Nothing)
            Catch ex As Exception
                onFailure(ex)
            End Try
        End Sub

        ''' <summary>
        ''' The callback receives a getter instead of a value: calling it returns the parsed message
        ''' or throws an IOException wrapping the cause. The caller therefore handles success and
        ''' failure in one Try.
        ''' </summary>
        Private Sub ReceiveMessageAsync(socket As UDTSocket, callback As Action(Of Func(Of NatTraversalMessage)))
            If socket Is Nothing Then
                Throw New ArgumentNullException("socket", "socket is nothing.")
            End If

            If callback Is Nothing Then
                Throw New ArgumentNullException("callback", "callback is nothing.")
            End If

            Dim onFailure = Sub(ex As Exception)
                                Try
                                    socket.Close()
                                Catch
                                End Try

                                callback(Function() As NatTraversalMessage
                                             Throw New IOException("Unable to read message.", ex)
                                         End Function)
                            End Sub

            Try
                ' A single receive of up to MAX_MESSAGE_LENGTH bytes is parsed as one whole
                ' message.
                Dim receiveBuffer As Byte() = New Byte(NatTraversalMessage.MAX_MESSAGE_LENGTH - 1) {}
                socket.BeginReceive(
                    receiveBuffer,
                    0,
                    receiveBuffer.Length,
                    Sub(ar)
                        Dim message As NatTraversalMessage
                        Try
                            Dim received As Integer = socket.EndReceive(ar)
                            If received = 0 Then
                                Throw New IOException("Can't receive message.")
                            End If

                            message = New NatTraversalMessage(receiveBuffer, 0, received)
                        Catch ex As Exception
                            onFailure(ex)
                            Return
                        End Try

                        ' Called outside the Try, so an error inside the callback does not trigger
                        ' onFailure.
                        callback(Function() message)
                    End Sub, Nothing)
            Catch ex As Exception
                onFailure(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Each accepted UDT socket carries one message, which this dispatches by code. A missing
        ''' endpoint, an unknown code or any error closes the socket without a reply.
        ''' </summary>
        Private Sub ProcessRequest(clientSocket As UDTSocket)
            Try
                clientSocket.ReceiveTimeOut = CONNECTION_TIMEOUT
                clientSocket.AsyncMode = True

                ReceiveMessageAsync(
                    clientSocket,
                    Sub(getter As Func(Of NatTraversalMessage))
                        Try
                            Dim message As NatTraversalMessage = getter()
                            If message.EndPoint Is Nothing Then
                                clientSocket.Close()
                                Return
                            End If

                            Select Case message.MessageCode
                                ' PrivateEndPointFailed takes the same path as Request, but
                                ' ProcessRequestMessage gives the same-address shortcut only to
                                ' Request, so this code always goes through the TCP notification.
                                Case Messages.Request,
                                     Messages.PrivateEndPointFailed
                                    ProcessRequestMessage(clientSocket, message)
                                Case Messages.Acknowledge
                                    ProcessAcknowledgeMessage(clientSocket, message)
                                Case Else
                                    clientSocket.Close()
                            End Select
                        Catch
                            clientSocket.Close()
                        End Try
                    End Sub)
            Catch ex As Exception
                clientSocket.Close()
            End Try
        End Sub

        Private Sub SendFailedMessageAndCloseAsync(clientSocket As UDTSocket)
            ' With no callback, a failed send just closes the socket.
            SendMessageAsync(clientSocket, New NatTraversalMessage(Messages.Failed), True, Nothing)
        End Sub

        ''' <summary>
        ''' The target answers a notice, and message.EndPoint names the requester's endpoint as the
        ''' server recorded it. The first pending request from that requester whose destination
        ''' address equals the acknowledger's address is taken out and answered.
        ''' </summary>
        Private Sub ProcessAcknowledgeMessage(clientSocket As UDTSocket, message As NatTraversalMessage)
            ' Check if the initiator is waiting crazy enough to make a request for that source.
            Dim requestEndPoint As IPEndPoint
            Dim initiatorRequests As LinkedList(Of ConnectionRequest) = Nothing
            SyncLock _pendingConnectionRequests
                _pendingConnectionRequests.TryGetValue(message.EndPoint, initiatorRequests)
            End SyncLock

            If initiatorRequests Is Nothing Then
                SendFailedMessageAndCloseAsync(clientSocket)
                Return
            End If

            Dim request As ConnectionRequest = Nothing
            ' Only addresses are compared, so the acknowledger's UDT port need not match the port
            ' in DestinationEndPoint.
            requestEndPoint = DirectCast(clientSocket.RemoteEndPoint, IPEndPoint)

            SyncLock initiatorRequests
                ' The count check is needed because the loop reads First.Value before testing
                ' anything. For a list [A for address X, B for address Y] and an Acknowledge from
                ' Y: A does not match, A is not Last, so B is tried, matches, is unlinked, and the
                ' loop exits.
                If initiatorRequests.Count > 0 Then
                    Dim current As LinkedListNode(Of ConnectionRequest) = Nothing
                    Do
                        current = If(current Is Nothing, initiatorRequests.First, current.Next)
                        If current.Value.DestinationEndPoint.Address.Equals(requestEndPoint.Address) Then
                            request = current.Value
                            initiatorRequests.Remove(current)
                            Exit Do
                        End If
                    Loop While (current IsNot initiatorRequests.Last)
                End If
            End SyncLock

            If request Is Nothing Then
                SendFailedMessageAndCloseAsync(clientSocket)
                Return
            End If

            ' The requester learns the acknowledger's endpoint and the acknowledger gets OK; both
            ' sockets close after sending, and the empty callbacks ignore send errors.
            SendMessageAsync(request.RequestSocket, New NatTraversalMessage(Messages.ConnectionAccepted, requestEndPoint),
                            True, Sub(ex As Exception)
                                  End Sub)
            SendMessageAsync(clientSocket, New NatTraversalMessage(Messages.OK), True,
                             Sub(ex As Exception)
                             End Sub)

            ' Invalidating first stops Dispose from closing the socket while ConnectionAccepted is
            ' still being sent; Dispose still unregisters the request from the target's Requests.
            ' The node is already unlinked, so the sweep cannot dispose it again.
            request.InvalidateRequestSocket()
            request.Dispose()
        End Sub

        ''' <summary>
        ''' The target is looked up among TCP-registered clients by message.EndPoint; an unknown
        ''' target gets Failed at once.
        ''' </summary>
        Private Sub ProcessRequestMessage(clientSocket As UDTSocket, message As NatTraversalMessage)
            Dim destInfo As ConnectedClient = Nothing
            SyncLock _connectedClients
                _connectedClients.TryGetValue(message.EndPoint, destInfo)
            End SyncLock

            If destInfo Is Nothing Then
                SendFailedMessageAndCloseAsync(clientSocket)
                Return
            End If

            Dim requestEndPoint As IPEndPoint = DirectCast(clientSocket.RemoteEndPoint, IPEndPoint)

            ' When requester and target share a public address, the requester is told the target's
            ' private address and port to try directly, and nothing is parked. After a
            ' PrivateEndPointFailed the same pair falls through to the relayed notice below.
            If message.MessageCode = Messages.Request AndAlso requestEndPoint.Address.Equals(message.EndPoint.Address) Then
                SendMessageAsync(clientSocket, New NatTraversalMessage(Messages.TryPrivateEndPoint, New IPEndPoint(destInfo.PrivateAddress, CInt(destInfo.Port))), True,
                                 Sub(ex As Exception)
                                 End Sub)
                Return
            End If

            ' Pending requests are keyed by the requester's endpoint as the server sees it; the
            ' Acknowledge message later names that endpoint to find them. The list is found and
            ' added to under the map's lock, so the sweep can't drop it in between.
            Dim pendingRequests As LinkedList(Of ConnectionRequest)
            Dim connectionRequest As LinkedListNode(Of ConnectionRequest)
            SyncLock _pendingConnectionRequests
                If Not Me._pendingConnectionRequests.ContainsKey(requestEndPoint) Then
                    Me._pendingConnectionRequests.Add(requestEndPoint, New LinkedList(Of ConnectionRequest))
                End If
                pendingRequests = Me._pendingConnectionRequests(requestEndPoint)
                SyncLock pendingRequests
                    connectionRequest = pendingRequests.AddLast(New ConnectionRequest(message.EndPoint, clientSocket, destInfo))
                End SyncLock
            End SyncLock

            ' If notifying the target over TCP fails, the request is withdrawn from its list. The
            ' target is dropped from the map only if the map still holds this same record, since a
            ' newer registration may have replaced it. Its connection is then closed and the
            ' requester is told Failed.
            Dim onRequestFailure = Sub(ex As Exception)
                                       SyncLock pendingRequests
                                           pendingRequests.Remove(connectionRequest)
                                       End SyncLock

                                       SyncLock _connectedClients
                                           Dim currentClient As ConnectedClient = Nothing
                                           _connectedClients.TryGetValue(message.EndPoint, currentClient)
                                           If destInfo Is currentClient Then
                                               _connectedClients.Remove(message.EndPoint)
                                           End If
                                       End SyncLock

                                       destInfo.CloseConnection()
                                       SendFailedMessageAndCloseAsync(clientSocket)
                                   End Sub

            Try
                ' The notice carries the requester's endpoint and is written straight to the
                ' target's TCP socket, which is also passed as the async state for EndSend.
                Dim buffer As [Byte]() = New NatTraversalMessage(Messages.ConnectionRequestReceived, requestEndPoint).Encode()
                destInfo.Client.Client.BeginSend(buffer, 0, buffer.Length, SocketFlags.None,
                                                 Sub(ar)
                                                     Try
                                                         Dim socket As Socket = DirectCast(ar.AsyncState, Socket)
                                                         socket.EndSend(ar)
                                                     Catch e As Exception
                                                         onRequestFailure(e)
                                                     End Try
                                                 End Sub, destInfo.Client.Client)
            Catch e As SocketException
                onRequestFailure(e)
            End Try
        End Sub

        ''' <summary>
        ''' The flag is set first so callbacks still in flight, such as ProcessTcpConnection and
        ''' OnClientDisconnect, see the shutdown and stop. Listeners and timer are released whether
        ''' or not disposing is True.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                Me.disposedValue = True

                Dim temporaryListener = _udtListener
                ' The field is cleared before disposing so that a CriticalError raised during
                ' disposal fails the sender check in _listener_CriticalError and no new listener
                ' is built.
                _udtListener = Nothing
                temporaryListener.Dispose()

                ' When the pending accept ends with ObjectDisposedException, ProcessTcpConnection
                ' finds disposedValue set and returns without rebuilding.
                _tcpListener.[Stop]()
                _tcpListener = Nothing

                _garbageCollectTimer.Dispose()
                _garbageCollectTimer = Nothing

                If disposing Then
                    ' Dispose managed resources.
                    SyncLock _connectedClients
                        For Each node As ConnectedClient In _connectedClients.Values
                            Try
                                node.Stream.Close()
                                node.Client.Close()
                            Catch e As Exception
                            End Try
                        Next
                        _connectedClients.Clear()
                        ' Both collections end as Nothing, so code that runs after Dispose must
                        ' check disposedValue before touching them.
                        _connectedClients = Nothing
                    End SyncLock

                    SyncLock _pendingConnectionRequests
                        For Each pendingRequestsList As LinkedList(Of ConnectionRequest) In _pendingConnectionRequests.Values
                            SyncLock pendingRequestsList
                                For Each pendingRequestInfo As ConnectionRequest In pendingRequestsList
                                    pendingRequestInfo.RequestSocket.Close()
                                Next
                                pendingRequestsList.Clear()
                            End SyncLock
                        Next
                        _pendingConnectionRequests.Clear()
                        _pendingConnectionRequests = Nothing
                    End SyncLock
                End If
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
            Me.Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Every UDT socket the listener accepts goes straight to ProcessRequest on the event's
        ''' thread.
        ''' </summary>
        Private Sub _listener_AcceptedSocket(sender As Object, e As AcceptedSocketEventArgs) _
            Handles _udtListener.AcceptedSocket
            ProcessRequest(e.Socket)
        End Sub

        Private Sub _listener_CriticalError(sender As Object, e As ErrorEventArgs) Handles _udtListener.CriticalError
            ' Errors from a listener that has already been replaced or cleared are ignored, so
            ' only the current one is rebuilt, on the same port.
            If _udtListener IsNot sender Then
                Return
            End If

            _udtListener.Dispose()
            SetupUdtListener()
        End Sub
    End Class
End Namespace
