Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports MonoTorrent.Udt
Imports MonoTorrent.Udt.NatTraversal
Imports UDT

''' <summary>
''' Tests in the same xUnit collection never run in parallel, and both tests here touch process-wide
''' UDT state such as UdtSocketManager.LocalPort and the listener manager's processors.
''' </summary>
<Collection("UDT sockets of the process")>
Public Class UdtTests
    ''' <summary>
    ''' Milliseconds; used both as the WaitOne limit and as the polling deadline for server
    ''' registration.
    ''' </summary>
    Private Const WAIT As Integer = 10000

    <Fact>
    Public Sub StreamEndsExchangeDataOverLoopback()
        Using listener As New UDTSocket(AddressFamily.InterNetwork, SocketType.Stream),
              client As New UDTSocket(AddressFamily.InterNetwork, SocketType.Stream)
            listener.Bind(New IPEndPoint(IPAddress.Loopback, 0))
            listener.Listen(10)
            listener.AsyncMode = True

            ' An accept that no connection answers ends at the receive timeout.
            listener.ReceiveTimeOut = 500
            ' The accept starts before any client exists, so it can only end through the 500 ms
            ' receive timeout; WaitOne sees it complete and the failure surfaces at EndAccept.
            Dim acceptResult = listener.BeginAccept(Nothing, Nothing)
            Assert.True(acceptResult.AsyncWaitHandle.WaitOne(WAIT))
            Dim timedOut = Assert.Throws(Of UdtAsyncException)(Sub() listener.EndAccept(acceptResult))
            Assert.IsType(Of TimeoutException)(timedOut.InnerException)
            ' The limit goes back to -1 before the real accept, so the 500 ms timeout does not cut
            ' it short.
            listener.ReceiveTimeOut = -1

            ' Posted before Connect so the accept is already pending when the connection arrives.
            acceptResult = listener.BeginAccept(Nothing, Nothing)

            ' LocalEndPoint carries the port chosen by binding to port 0.
            client.Connect(listener.LocalEndPoint)
            Assert.True(acceptResult.AsyncWaitHandle.WaitOne(WAIT))
            Using server = listener.EndAccept(acceptResult)
                Assert.Equal(IPAddress.Loopback, CType(server.RemoteEndPoint, IPEndPoint).Address)
                Dim serverStream As New UDTStream(server)
                Dim clientStream As New UDTStream(client)

                ' A read posted before any data arrives waits in the epoll back end.
                Dim received(99) As Byte
                Dim readResult = serverStream.BeginRead(received, 0, received.Length, Nothing, Nothing)
                ' Checked before any write, this shows the read did not complete synchronously and
                ' is really waiting.
                Assert.False(readResult.IsCompleted)
                clientStream.Write({1, 2, 3, 4, 5}, 0, 5)
                Assert.True(readResult.AsyncWaitHandle.WaitOne(WAIT))
                ' EndRead returns the 5 bytes written, although the buffer holds 100.
                Assert.Equal(5, serverStream.EndRead(readResult))
                Assert.Equal(New Byte() {1, 2, 3, 4, 5}, received.Take(5).ToArray())

                ' The other way, async write against a blocking read.
                Dim data = Enumerable.Range(0, 100000).Select(Function(i) CByte(i Mod 251)).ToArray()
                ' EndWrite right after BeginWrite waits for the 100,000-byte async write. Values
                ' cycle through 0..250, so index 251 holds 0 and index 256 holds 5, and a chunk
                ' placed at a wrong 256-byte offset would not compare equal.
                serverStream.EndWrite(serverStream.BeginWrite(data, 0, data.Length, Nothing, Nothing))
                Dim back(data.Length - 1) As Byte, total = 0
                ' Read may return fewer bytes than asked, so the loop keeps filling from offset
                ' total until all 100,000 arrive.
                While total < back.Length
                    Dim n = clientStream.Read(back, total, back.Length - total)
                    ' A 0 would mean end of stream, and without this assert the loop would spin
                    ' forever.
                    Assert.NotEqual(0, n)
                    total += n
                End While
                Assert.Equal(data, back)

                ' A closed peer ends the read waiting for it.
                readResult = serverStream.BeginRead(received, 0, received.Length, Nothing, Nothing)
                client.Close()
                Assert.True(readResult.AsyncWaitHandle.WaitOne(WAIT))
                ' Closing the client ends the pending server read with 0, the end-of-stream
                ' result.
                Assert.Equal(0, serverStream.EndRead(readResult))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ClientReachesARegisteredClientThroughTheServer()
        ' A TCP port for the NatTraversalServer; another process could take it between this check
        ' and the server's start.
        Dim serverPort = FreePort(False)
        Dim serverEndPoint As New IPEndPoint(IPAddress.Loopback, serverPort)

        Dim accepted As UDTSocket = Nothing
        Dim acceptedEvent As New ManualResetEvent(False)
        ' Runs when the listener manager hands over an incoming socket; it keeps the socket for
        ' the read below and signals the event.
        Dim processor As UdtSocketProcessor = Function(socket)
                                                  accepted = socket
                                                  acceptedEvent.Set()
                                                  Return True
                                              End Function
        Using server As New NatTraversalServer(serverPort)
            ' Client B listens on a port of its own (the process's listener, which an earlier test
            ' may have started) and registers it with the server.
            UdtSocketListenerManager.Start()
            ' B's port is read before LocalPort is set to 0 below, so it still names the listener
            ' B registered from.
            Dim portB = UdtSocketManager.LocalPort
            UdtSocketListenerManager.RegisterProcessor(processor)
            Try
                Using clientB As New NatTraversalClient(serverEndPoint)
                    ' The private _connectedClients dictionary is read by reflection and polled
                    ' for B's endpoint; on timeout the loop just ends and the assertions further
                    ' down fail instead.
                    Dim registered = DirectCast(GetType(NatTraversalServer).GetField("_connectedClients", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(server), IDictionary)
                    Dim deadline = DateTime.Now.AddMilliseconds(WAIT)
                    While Not registered.Contains(New IPEndPoint(IPAddress.Loopback, portB)) AndAlso DateTime.Now < deadline
                        Thread.Sleep(50)
                    End While

                    ' Client A, on another port, asks the server for a connection to B.
                    UdtSocketManager.LocalPort = 0
                    ' With LocalPort reset to 0, A binds a different port than B, and
                    ' TryNatTraverse asks the server for a socket to B.
                    Using clientA As New NatTraversalClient(serverEndPoint),
                          socket = clientA.TryNatTraverse(New IPEndPoint(IPAddress.Loopback, portB))
                        Assert.NotNull(socket)
                        Assert.True(acceptedEvent.WaitOne(WAIT))
                        socket.Send({7, 8, 9})
                        Dim received(9) As Byte
                        ' The accepted socket is the one the processor stored; reading through it
                        ' shows the 3 bytes crossed from A to B.
                        Assert.Equal(3, New UDTStream(accepted).Read(received, 0, received.Length))
                        Assert.Equal(New Byte() {7, 8, 9}, received.Take(3).ToArray())
                        accepted.Close()
                    End Using
                End Using
            Finally
                ' The processor is registered with a process-wide manager, so it is removed even
                ' when the test fails, keeping it from catching sockets of later tests.
                UdtSocketListenerManager.UnregisterProcessor(processor)
            End Try
        End Using
    End Sub
End Class
