' Encodes, decodes and sends fixed-size binary NAT traversal messages over UDT sockets or TCP
' clients. A message is a 4-byte code, optionally followed by a 4-byte IPv4 address and a 2-byte
' port, so it is 4 or 10 bytes long. Encode produces that layout and the byte-array constructor
' parses it back. The shared Send overloads build a message and send it in one call.
Imports System.Net.Sockets
Imports System.Net
Imports UDT
Imports System.Runtime.InteropServices

Namespace NatTraversal
	Public Class NatTraversalMessage

    Public Const MAX_MESSAGE_LENGTH As Integer = 256

    Public ReadOnly Property MessageCode() As Messages
      Get
        Return _messageCode
      End Get
    End Property
    Private _messageCode As Messages

    Public ReadOnly Property EndPoint() As IPEndPoint
      Get
        Return _endPoint
      End Get
    End Property
    Private _endPoint As IPEndPoint

    Public Sub New(ByVal messageCode As Messages)
      Me.New(messageCode, Nothing)
    End Sub

    Public Sub New(ByVal messageCode As Messages, ByVal endPoint As IPEndPoint)
      Me._messageCode = messageCode
      Me._endPoint = endPoint
    End Sub

    ''' <summary>
    ''' Validates the range first: a 10-byte buffer with offset 2 and length 10 leaves only 8 bytes,
    ''' so ArgumentException is thrown. The length alone selects the format, and any length other
    ''' than 4 or 10 raises InvalidOperationException.
    ''' </summary>
    Public Sub New(ByVal buffer As Byte(), ByVal offset As Integer, ByVal length As Integer)

      If buffer Is Nothing Then
        Throw New ArgumentNullException("buffer", "Buffer cannot be null.")
      End If

      ' If the offset isn't valid, throw
      If offset < 0 Then
        Throw New ArgumentOutOfRangeException("offset", "Non-negative number required.")
      End If

      ' If the length isn't valid, throw.
      If length < 0 Then
        Throw New ArgumentOutOfRangeException("count", "Non-negative number required.")
      End If

      ' If we don't have enough data in the array, throw
      If buffer.Length - offset < length Then
        Throw New ArgumentException("Offset and length were out of bounds for the array or count is greater than the number of elements from index to the end of the source collection.")
      End If

      Select Case length

        Case 4
          _messageCode = CType(BitConverter.ToInt32(buffer, offset), Messages)

        Case 10
          _messageCode = CType(BitConverter.ToInt32(buffer, offset), Messages)
          If length > 4 Then
            ' Reads the address as a 32-bit value and the port from the next two bytes, both
            ' through BitConverter in host byte order, mirroring Encode.
            _endPoint = New IPEndPoint(New IPAddress(BitConverter.ToUInt32(buffer, offset + 4)), BitConverter.ToUInt16(buffer, offset + 8))
          End If

        Case Else
          Throw New InvalidOperationException("Invalid message")
      End Select


    End Sub

    Public Overrides Function ToString() As String
      Return String.Format("{0}, {1}", _messageCode.ToString, If(_endPoint Is Nothing, "(no endpoint information)", _endPoint.ToString))
    End Function

    ''' <summary>
    ''' Only the first four address bytes are copied, so the layout holds an IPv4 address. The port
    ''' is the low two bytes of a 32-bit value: on a little-endian machine, port 6881 (0x1AE1)
    ''' becomes bytes E1 1A.
    ''' </summary>
    Public Function Encode() As Byte()

      Dim ret = New Byte(If(_endPoint Is Nothing, 4, 10) - 1) {}

      Array.Copy(BitConverter.GetBytes(CInt(_messageCode)), ret, 4)

      If _endPoint IsNot Nothing Then
        Array.Copy(_endPoint.Address.GetAddressBytes, 0, ret, 4, 4)
        Array.Copy(BitConverter.GetBytes(CUInt(_endPoint.Port)), 0, ret, 8, 2)
      End If

      Return ret

    End Function

    Public Sub Send(ByVal socket As UDTSocket)

      Dim buffer = Me.Encode

      socket.Send(buffer)

    End Sub

    Public Sub Send(ByVal client As TcpClient)

      Dim buffer = Me.Encode

      ' Writes only the encoded bytes, with no length prefix.
      client.GetStream.Write(buffer, 0, buffer.Length)

    End Sub

    Public Shared Sub Send(ByVal socket As UDTSocket, ByVal messageCode As Messages)

      Dim msg = New NatTraversalMessage(messageCode)
      msg.Send(socket)

    End Sub

    Public Shared Sub Send(ByVal socket As UDTSocket, ByVal messageCode As Messages, ByVal endPoint As IPEndPoint)

      Dim msg = New NatTraversalMessage(messageCode, endPoint)
      msg.Send(socket)

    End Sub

    ''' <summary>
    ''' A failed send is ignored so the socket is still closed.
    ''' </summary>
    Public Shared Sub SendFailedMessageAndClose(ByVal socket As UDTSocket)
      Try
        NatTraversalMessage.Send(socket, Messages.Failed)
      Catch ex As Exception
      End Try

      socket.Close()
    End Sub

    Public Shared Sub Send(ByVal client As TcpClient, ByVal messageCode As Messages)

      Dim msg = New NatTraversalMessage(messageCode)
      msg.Send(client)

    End Sub

    Public Shared Sub Send(ByVal client As TcpClient, ByVal messageCode As Messages, ByVal endPoint As IPEndPoint)

      Dim msg = New NatTraversalMessage(messageCode, endPoint)
      msg.Send(client)

    End Sub

  End Class
End Namespace
