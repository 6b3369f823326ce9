Imports System.Net
Imports System.Net.Sockets
Imports UDT

''' <summary>
''' Makes the UDT sockets of this process: all with the same options and bound to the one UDP port,
''' LocalPort, that the NAT traversal server and the peers are told of (UDT multiplexes the
''' sockets over it).
''' </summary>
Public NotInheritable Class UdtSocketManager

    ''' <summary>
    ''' The UDP port every socket binds; 0 lets the system choose (UdtSocketListenerManager.Start
    ''' then keeps the port it got).
    ''' </summary>
    Public Shared Property LocalPort As Integer

    ''' <summary>
    ''' The largest UDT packet (UDT_MSS) in bytes; 0 keeps the library's default. Sockets share
    ''' LocalPort only when they have the same packet size.
    ''' </summary>
    Public Shared Property MaxPacketSize As Integer

    Public Shared Function CreateSocket() As UDTSocket
        Dim socket As New UDTSocket(AddressFamily.InterNetwork, SocketType.Stream)
        Try
            SetSocketOptions(socket)
            socket.Bind(New IPEndPoint(IPAddress.Any, LocalPort))
        Catch
            socket.Close()
            Throw
        End Try
        Return socket
    End Function

    Public Shared Sub SetSocketOptions(socket As UDTSocket)
        If MaxPacketSize > 0 Then
            socket.SetSocketOption(SocketOptionLevel.Socket, UDTSocketOptionName.UDT_MSS, MaxPacketSize)
        End If
    End Sub

End Class
