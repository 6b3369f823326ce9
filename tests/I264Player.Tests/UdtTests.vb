Imports System.Net
Imports System.Net.Sockets
Imports UDT

Public Class UdtTests
    Private Const WAIT As Integer = 10000

    <Fact>
    Public Sub StreamEndsExchangeDataOverLoopback()
        Using listener As New UDTSocket(AddressFamily.InterNetwork, SocketType.Stream),
              client As New UDTSocket(AddressFamily.InterNetwork, SocketType.Stream)
            listener.Bind(New IPEndPoint(IPAddress.Loopback, 0))
            listener.Listen(10)
            listener.AsyncMode = True
            Dim acceptResult = listener.BeginAccept(Nothing, Nothing)

            client.Connect(listener.LocalEndPoint)
            Assert.True(acceptResult.AsyncWaitHandle.WaitOne(WAIT))
            Using server = listener.EndAccept(acceptResult)
                Assert.Equal(IPAddress.Loopback, CType(server.RemoteEndPoint, IPEndPoint).Address)
                Dim serverStream As New UDTStream(server)
                Dim clientStream As New UDTStream(client)

                ' A read posted before any data arrives waits in the epoll back end.
                Dim received(99) As Byte
                Dim readResult = serverStream.BeginRead(received, 0, received.Length, Nothing, Nothing)
                Assert.False(readResult.IsCompleted)
                clientStream.Write({1, 2, 3, 4, 5}, 0, 5)
                Assert.True(readResult.AsyncWaitHandle.WaitOne(WAIT))
                Assert.Equal(5, serverStream.EndRead(readResult))
                Assert.Equal(New Byte() {1, 2, 3, 4, 5}, received.Take(5).ToArray())

                ' The other way, async write against a blocking read.
                Dim data = Enumerable.Range(0, 100000).Select(Function(i) CByte(i Mod 251)).ToArray()
                serverStream.EndWrite(serverStream.BeginWrite(data, 0, data.Length, Nothing, Nothing))
                Dim back(data.Length - 1) As Byte, total = 0
                While total < back.Length
                    Dim n = clientStream.Read(back, total, back.Length - total)
                    Assert.NotEqual(0, n)
                    total += n
                End While
                Assert.Equal(data, back)

                ' A closed peer ends the stream.
                client.Close()
                readResult = serverStream.BeginRead(received, 0, received.Length, Nothing, Nothing)
                Assert.True(readResult.AsyncWaitHandle.WaitOne(WAIT))
                Assert.Equal(0, serverStream.EndRead(readResult))
            End Using
        End Using
    End Sub
End Class
