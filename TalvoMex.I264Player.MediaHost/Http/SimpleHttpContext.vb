' Serves one HTTP request over an accepted TcpClient. The constructor reads the GET request line
' and headers right away; the caller then sets the status, headers and ContentLength and writes
' the body. The first call to GetWriteStream writes the response header block, so these values
' must be settled before that call. Close(content) does all of this for a whole byte array and
' then disposes. Dispose closes the reader, the network stream and the client, and members that
' rely on them fail afterwards.
Imports System.Net.Sockets
Imports System.IO
Imports System.Collections.Specialized
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Net
Imports TalvoMex.I264Player.Common.Diagnostics
Imports TalvoMex.I264Player.Common

Namespace Http
    Public Class SimpleHttpContext
        Inherits LoggableClass
        Implements IDisposable

        Private _client As TcpClient
        Private _stream As Stream
        ''' <summary>
        ''' StreamReader buffers ahead, so bytes after the header block may already be in this
        ''' reader's buffer rather than still waiting in _stream.
        ''' </summary>
        Private _reader As streamReader
        Private _requestHeaders As NameValueCollection = New NameValueCollection
        Private _responseHeaders As NameValueCollection = New NameValueCollection
        Private _responseHeaderWritten As Boolean = False
        Private _rawUrl As String
        Private _statusCode As Integer = 200
        Private _statusDescription As String = "OK"
        ''' <summary>
        ''' -1 means unset; WriteHeaders refuses to send anything until a value of zero or more has
        ''' been assigned.
        ''' </summary>
        Private _contentLength As Long = -1

        Public ReadOnly Property Client As TcpClient
            Get
                Return _client
            End Get
        End Property

        Public Property ContentLength As Long
            Get
                Return _contentLength
            End Get
            Set(ByVal value As Long)
                _contentLength = value
            End Set
        End Property

        Public Property StatusDescription As String
            Get
                Return _statusDescription
            End Get
            Set(ByVal value As String)
                _statusDescription = value
            End Set
        End Property

        Public Property StatusCode As Integer
            Get
                Return _statusCode
            End Get
            Set(ByVal value As Integer)
                _statusCode = value
            End Set
        End Property

        ''' <summary>
        ''' A Nothing argument is sent as an empty body with Content-Length 0. ContentLength must be
        ''' set before GetWriteStream, because that call writes the headers on first use; the
        ''' connection is closed after the body.
        ''' </summary>
        Public Overloads Sub Close(ByVal content As Byte())
            If content Is Nothing Then
                content = New Byte() {}
            End If
            ContentLength = content.Length
            GetWriteStream.Write(content, 0, content.Length)
            Dispose()
        End Sub

        Public Overloads Sub Close()
            Dispose()
        End Sub

        ''' <summary>
        ''' Parses the whole request header before returning, so the caller (EndGetContext) blocks
        ''' on ReadLine until the client sends it. Malformed input disposes the connection and
        ''' throws InvalidOperationException.
        ''' </summary>
        Friend Sub New(ByVal client As TcpClient)
            _client = client
            Log.InfoFormat("SimpleHttpContext is created, remote endpoint: {0}", RemoteEndPoint)
            _stream = client.GetStream
            ReadHeaders()
        End Sub

        Private Sub ReadHeaders()
            LoggingUtils.Enter(Log, "ReadHeaders")
            _reader = New StreamReader(_stream)
            Dim line = _reader.ReadLine
            ' Only GET with HTTP/1.0 or 1.1 is accepted, and the url group is everything in
            ' between, e.g. "GET /a b HTTP/1.1" gives "/a b". If the client closed the connection,
            ' the Nothing line becomes "" and fails the match.
            Dim m = Regex.Match(If(line, ""), "^GET (?<url>.+) HTTP/1\.(0|1)$", RegexOptions.ExplicitCapture Or RegexOptions.Singleline)
            If Not m.Success Then
                Dispose()
                Throw New InvalidOperationException("Invalid request")
            End If
            _rawUrl = m.Groups("url").Value
            line = _reader.ReadLine
            ' Headers end at the first empty line. At end of stream ReadLine returns Nothing,
            ' which VB compares equal to "", so that also ends the loop.
            Do While line <> ""
                Dim nv = line.Split(New Char() {":"c}, 2)
                If nv.Length <> 2 Then
                    Dispose()
                    Throw New InvalidOperationException("Invalid request")
                End If
                _requestHeaders.Set(nv(0).Trim, nv(1).Trim)
                line = _reader.ReadLine
            Loop
            LoggingUtils.Exit(Log, "ReadHeaders")
        End Sub

        Public Sub WriteHeaders()
            LoggingUtils.Enter(Log, "WriteHeaders")
            If ContentLength < 0 Then
                Throw New InvalidOperationException("ContentLength must be set.")
            End If
            ' Always overwrites any Content-Length added through AddHeader with the ContentLength
            ' property.
            _responseHeaders.Set("Content-Length", ContentLength.ToString)
            Dim sb As New StringBuilder
            ' Produces, for example, "HTTP/1.1 200 OK" with the defaults.
            sb.AppendFormat("HTTP/1.1 {0} {1}", StatusCode, StatusDescription)
            sb.AppendLine()
            For Each name In _responseHeaders.AllKeys
                sb.AppendFormat("{0}: {1}", name, _responseHeaders(name))
                sb.AppendLine()
            Next
            ' The empty line ends the header block; any bytes written to the stream after it form
            ' the body.
            sb.AppendLine()
            Dim str = sb.ToString
            If Log.IsDebugEnabled Then
                Log.DebugFormat("Response header:")
                For Each line In sb.ToString.Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
                    Log.Debug("    " + line)
                Next
            End If
            ' Sent as UTF-8 straight to the network stream; the flag makes GetWriteStream skip
            ' this step on later calls.
            Dim buf = Encoding.UTF8.GetBytes(str)
            _stream.Write(buf, 0, buf.Length)
            _responseHeaderWritten = True
            LoggingUtils.Exit(Log, "WriteHeaders")
        End Sub

        Public Sub AddHeader(ByVal name As String, ByVal value As String)
            _responseHeaders.Set(name, value)
        End Sub

        ''' <summary>
        ''' Returns the raw network stream, writing the headers first if needed, so headers or
        ''' status changed after the first call are never sent.
        ''' </summary>
        Public Function GetWriteStream() As Stream
            LoggingUtils.Enter(Log, "GetWriteStream")
            If Not _responseHeaderWritten Then
                WriteHeaders()
            End If
            Return _stream
        End Function

        Public ReadOnly Property RawUrl As String
            Get
                Return _rawUrl
            End Get
        End Property

        Public ReadOnly Property RemoteEndPoint As EndPoint
            Get
                Return _client.Client.RemoteEndPoint
            End Get
        End Property

        Public ReadOnly Property RequestHeaders As NameValueCollection
            Get
                Return _requestHeaders
            End Get
        End Property

        Public ReadOnly Property ResponseHeaders As NameValueCollection
            Get
                Return _responseHeaders
            End Get
        End Property

        ''' <summary>
        ''' True when connected and either nothing is readable within 1 microsecond, or a peek finds
        ''' pending bytes. A socket that is readable but has zero bytes means the peer closed. Any
        ''' exception, or a disposed context, gives False.
        ''' </summary>
        Public ReadOnly Property ClientConnected As Boolean
            Get
                If _client Is Nothing Then
                    Return False
                End If

                Try
                    If _client.Client.Connected Then
                        If Not _client.Client.Poll(1, SelectMode.SelectRead) Then
                            Return True
                        End If

                        ' only when there is pending data nad connected, return true
                        Dim check(1023) As Byte
                        ' Peek leaves the bytes in the socket buffer for later reads; a result of
                        ' 0 signals an orderly shutdown by the peer.
                        Return _client.Client.Receive(check, SocketFlags.Peek) > 0
                    Else
                        Return False
                    End If
                Catch ex As Exception
                    Return False
                End Try

            End Get

        End Property

        ''' <summary>
        ''' Passes through to the underlying socket; after Dispose _client is Nothing and this
        ''' throws.
        ''' </summary>
        Public Function Poll(ByVal microSeconds As Integer, ByVal mode As SelectMode) As Boolean
            Return _client.Client.Poll(microSeconds, mode)
        End Function

#Region "IDisposable Support"
        Private disposedValue As Boolean = False        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' The guard turns repeated calls into no-ops; resources are released in order: reader,
            ' stream, client.
            If Not Me.disposedValue Then
                If disposing Then
                    If _reader IsNot Nothing Then
                        _reader.Dispose()
                        _reader = Nothing
                    End If
                    If _stream IsNot Nothing Then
                        _stream.Dispose()
                        _stream = Nothing
                    End If
                    If _client IsNot Nothing Then
                        _client.Close()
                        _client = Nothing
                    End If
                    Log.Info("Disposed")
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Namespace
