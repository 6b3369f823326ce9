' Part of the content server's stand-in (see Program.vb): the BitTorrent tracker that the player's
' UdtTrackerClient (017) asks over TCP. Each request comes as a 4-byte length (machine byte order),
' a flag byte (1 = scrape) and UTF-8 key=value lines; each
' is answered, in request order on the same connection, with one bencoded dictionary. Per info hash
' it keeps the peers that announced (the connection's address, the announced port, the bytes they
' lack) and lists each the others, compact.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Web
Imports MonoTorrent.BEncoding

Public Class Tracker
    ''' <summary>Seconds between a peer's announces.</summary>
    Private Const AnnounceInterval As Integer = 60

    Private Class TrackedPeer
        Public EndPoint As IPEndPoint
        Public Left As Long
    End Class

    Private ReadOnly _listener As TcpListener
    ''' <summary>Info hash (hex) to the torrent's peers by peer id.</summary>
    Private ReadOnly _torrents As New Dictionary(Of String, Dictionary(Of String, TrackedPeer))

    Public Sub New(ByVal port As Integer)
        _listener = New TcpListener(IPAddress.Loopback, port)
        _listener.Start()
        Call New Thread(AddressOf Accept) With {.IsBackground = True}.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return DirectCast(_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>Lists a peer of the torrent as its announce would.</summary>
    Public Sub AddPeer(ByVal infoHash As Byte(), ByVal peerId As String, ByVal endPoint As IPEndPoint, ByVal left As Long)
        SyncLock _torrents
            GetPeers(infoHash)(peerId) = New TrackedPeer With {.EndPoint = endPoint, .Left = left}
        End SyncLock
    End Sub

    Private Function GetPeers(ByVal infoHash As Byte()) As Dictionary(Of String, TrackedPeer)
        Dim key = BitConverter.ToString(infoHash)
        Dim peers As Dictionary(Of String, TrackedPeer) = Nothing
        If Not _torrents.TryGetValue(key, peers) Then
            peers = New Dictionary(Of String, TrackedPeer)
            _torrents.Add(key, peers)
        End If
        Return peers
    End Function

    Private Sub Accept()
        Do
            Dim client = _listener.AcceptTcpClient()
            ThreadPool.QueueUserWorkItem(Sub() Serve(client))
        Loop
    End Sub

    Private Shared Function ReadFully(ByVal stream As Stream, ByVal count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Dim read = 0
        While read < count
            Dim n = stream.Read(data, read, count - read)
            If n <= 0 Then Throw New EndOfStreamException()
            read += n
        End While
        Return data
    End Function

    ''' <summary>Answers one client's requests until it closes the connection.</summary>
    Private Sub Serve(ByVal client As TcpClient)
        Try
            Using client
                Dim stream = client.GetStream()
                Dim address = DirectCast(client.Client.RemoteEndPoint, IPEndPoint).Address
                Do
                    Dim frame = ReadFully(stream, BitConverter.ToInt32(ReadFully(stream, 4), 0))
                    Dim values = Encoding.UTF8.GetString(frame, 1, frame.Length - 1).
                        Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).
                        Select(Function(line) line.Split({"="c}, 2)).
                        ToDictionary(Function(pair) pair(0), Function(pair) pair(1), StringComparer.OrdinalIgnoreCase)
                    Dim infoHash = HttpUtility.UrlDecodeToBytes(values("info_hash"))
                    Dim answer = If(frame(0) = 1, Scrape(infoHash), Announce(infoHash, values, address))
                    answer.Encode(stream)
                Loop
            End Using
        Catch ex As EndOfStreamException
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        End Try
    End Sub

    Private Function Announce(ByVal infoHash As Byte(), ByVal values As Dictionary(Of String, String), ByVal address As IPAddress) As BEncodedDictionary
        Dim peerId = values("peer_id")
        Dim compact As New MemoryStream()
        SyncLock _torrents
            Dim peers = GetPeers(infoHash)
            If values.ContainsKey("event") AndAlso values("event") = "stopped" Then
                peers.Remove(peerId)
            Else
                peers(peerId) = New TrackedPeer With {.EndPoint = New IPEndPoint(address, Integer.Parse(values("port"))), .Left = Long.Parse(values("left"))}
            End If
            For Each peer In peers.Where(Function(p) p.Key <> peerId).Select(Function(p) p.Value)
                compact.Write(peer.EndPoint.Address.GetAddressBytes(), 0, 4)
                compact.WriteByte(CByte(peer.EndPoint.Port >> 8))
                compact.WriteByte(CByte(peer.EndPoint.Port And 255))
            Next
            Console.WriteLine("Announce {0} from {1}:{2}, {3} peers", BitConverter.ToString(infoHash), address, values("port"), peers.Count)
        End SyncLock
        Dim answer As New BEncodedDictionary()
        answer("interval") = New BEncodedNumber(AnnounceInterval)
        answer("peers") = New BEncodedString(compact.ToArray())
        Return answer
    End Function

    Private Function Scrape(ByVal infoHash As Byte()) As BEncodedDictionary
        Dim counts As New BEncodedDictionary()
        SyncLock _torrents
            Dim peers = GetPeers(infoHash)
            counts("complete") = New BEncodedNumber(peers.Values.Where(Function(p) p.Left = 0).Count())
            counts("incomplete") = New BEncodedNumber(peers.Values.Where(Function(p) p.Left > 0).Count())
        End SyncLock
        Dim files As New BEncodedDictionary()
        files(New BEncodedString(infoHash)) = counts
        Dim answer As New BEncodedDictionary()
        answer("files") = files
        Return answer
    End Function
End Class
