Imports System.Net
Imports System.Net.Sockets

Namespace NatTraversal
    Partial Public Class NatTraversalServer

        ''' <summary>
        ''' Registers a client from its first message - its private IPv4 address and, in machine
        ''' byte order, the UDP port of its UDT sockets - under its public address and that port,
        ''' then watches the connection for its end. A client that doesn't send it in time is
        ''' dropped.
        ''' </summary>
        Private Sub ProcessTcpConnectionCompleted(tcpClient As TcpClient, networkStream As NetworkStream, getter As Func(Of Byte()))
            Try
                Dim data As Byte() = getter()
                Dim info As New ConnectedClient() With {
                    .PrivateAddress = New IPAddress(data.Take(4).ToArray()),
                    .PublicAddress = DirectCast(tcpClient.Client.RemoteEndPoint, IPEndPoint).Address,
                    .Port = BitConverter.ToUInt16(data, 4),
                    .Client = tcpClient,
                    .Stream = networkStream}

                SyncLock _connectedClients
                    _connectedClients(New IPEndPoint(info.PublicAddress, CInt(info.Port))) = info
                End SyncLock

                networkStream.BeginRead(_dummyBuffer, 0, _dummyBuffer.Length, AddressOf OnTcpConnectionReadComplete, info)
            Catch
                networkStream.Close()
                tcpClient.Close()
            End Try
        End Sub

    End Class
End Namespace
