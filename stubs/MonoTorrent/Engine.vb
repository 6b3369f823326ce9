' Stand-in for MonoTorrent (old 0.x API): a plain BitTorrent engine. It gets peers from the
' torrent's trackers, connects to them through PeerConnector (the receiver hands it UDT) or takes
' the connections a listener hands to HandleIncoming, asks each peer for whole pieces with a plain
' request and answer of its own, checks every piece against the torrent's SHA1 hashes and writes it
' through the PieceWriter chain on the IO loop; it answers other peers' requests from the same
' writer, so an engine holding the whole file seeds it.
'
' Wire format: each side sends a 40-byte handshake (info hash, then its 20-byte peer id); then
' messages of a 4-byte big-endian length, a type byte and the payload: Have (index), Bitfield,
' Request (index) and Piece (index, data).
Imports System.Net
Imports System.Text
Imports System.Threading
Imports MonoTorrent.Client.PieceWriters
Imports MonoTorrent.Client.Tracker
Imports MonoTorrent.Common

Namespace Client

    Public Class EngineSettings
        Public Property GlobalMaxConnections As Integer = 150
        Public Property GlobalMaxHalfOpenConnections As Integer = 5
        ''' <summary>
        ''' Bytes a second; 0 is no limit.
        ''' </summary>
        Public Property GlobalMaxDownloadSpeed As Integer
        Public Property GlobalMaxUploadSpeed As Integer
        ''' <summary>
        ''' The port announced to trackers, on which the listener takes peers' connections.
        ''' </summary>
        Public Property ListenPort As Integer
    End Class

    ''' <summary>
    ''' Counts one connection's (or a torrent's) payload and protocol bytes and their rates.
    ''' </summary>
    Public Class ConnectionMonitor
        Private ReadOnly _down As New SpeedMonitor, _up As New SpeedMonitor
        Private _protocolDown As Long, _protocolUp As Long

        Friend Sub Received(dataBytes As Integer, protocolBytes As Integer)
            _down.AddDelta(dataBytes)
            _down.Tick()
            Interlocked.Add(_protocolDown, protocolBytes)
        End Sub

        Friend Sub Sent(dataBytes As Integer, protocolBytes As Integer)
            _up.AddDelta(dataBytes)
            _up.Tick()
            Interlocked.Add(_protocolUp, protocolBytes)
        End Sub

        Public ReadOnly Property DownloadSpeed As Integer
            Get
                Return _down.Rate
            End Get
        End Property
        Public ReadOnly Property UploadSpeed As Integer
            Get
                Return _up.Rate
            End Get
        End Property
        Public ReadOnly Property DataBytesDownloaded As Long
            Get
                Return _down.Total
            End Get
        End Property
        Public ReadOnly Property DataBytesUploaded As Long
            Get
                Return _up.Total
            End Get
        End Property
        Public ReadOnly Property ProtocolBytesDownloaded As Long
            Get
                Return Interlocked.Read(_protocolDown)
            End Get
        End Property
        Public ReadOnly Property ProtocolBytesUploaded As Long
            Get
                Return Interlocked.Read(_protocolUp)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Holds a flow of bytes to a rate: Wait returns once total bytes fit limit bytes a second,
    ''' counted from when the limit was last changed.
    ''' </summary>
    Friend Class RateLimiter
        Private _limit As Integer
        Private _start As DateTime
        Private _startTotal As Long

        Public Sub Wait(limit As Func(Of Integer), total As Func(Of Long))
            Do
                Dim current = limit()
                SyncLock Me
                    If current <> _limit Then
                        _limit = current
                        _start = DateTime.UtcNow
                        _startTotal = total()
                    End If
                    If _limit <= 0 OrElse total() - _startTotal <= _limit * (DateTime.UtcNow - _start).TotalSeconds Then Return
                End SyncLock
                Thread.Sleep(50)
            Loop
        End Sub
    End Class

    Public Class PieceHashedEventArgs
        Inherits EventArgs
        Public ReadOnly Property PieceIndex As Integer
        Public ReadOnly Property HashPassed As Boolean
        Public Sub New(pieceIndex As Integer, hashPassed As Boolean)
            Me.PieceIndex = pieceIndex
            Me.HashPassed = hashPassed
        End Sub
    End Class

    Public Class ClientEngine
        Implements IDisposable

        Private ReadOnly _managers As New List(Of TorrentManager)
        Friend ReadOnly DownloadMonitor As New ConnectionMonitor, UploadMonitor As New ConnectionMonitor
        Friend ReadOnly DownloadLimiter As New RateLimiter, UploadLimiter As New RateLimiter

        Public ReadOnly Property Settings As EngineSettings
        Public ReadOnly Property Writer As PieceWriter
        ''' <summary>
        ''' This engine's 20-character id, sent in handshakes and announces.
        ''' </summary>
        Public ReadOnly Property PeerId As String = "-MT0000-" & Guid.NewGuid().ToString("N").Substring(0, 12)
        ''' <summary>
        ''' Opens a connection to a peer's ConnectionUri.
        ''' </summary>
        Public Property PeerConnector As Func(Of Uri, Stream)

        Public Sub New(settings As EngineSettings, writer As PieceWriter)
            Me.Settings = settings
            Me.Writer = writer
        End Sub

        Public ReadOnly Property Torrents As IList(Of TorrentManager)
            Get
                SyncLock _managers
                    Return _managers.ToList()
                End SyncLock
            End Get
        End Property

        Public Sub Register(manager As TorrentManager)
            SyncLock _managers
                manager.Engine = Me
                _managers.Add(manager)
            End SyncLock
        End Sub

        Public Sub Unregister(manager As TorrentManager)
            SyncLock _managers
                _managers.Remove(manager)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Takes a connection a peer opened: its handshake names the torrent, whose manager then
        ''' serves it. A connection naming no registered torrent is closed.
        ''' </summary>
        Public Sub HandleIncoming(connection As Stream, remote As Uri)
            ThreadPool.QueueUserWorkItem(
                Sub()
                    Try
                        Dim hs = PeerConnection.ReadHandshake(connection)
                        Dim manager = Torrents.FirstOrDefault(Function(m) m.Torrent.InfoHash.SequenceEqual(hs.Key))
                        If manager Is Nothing OrElse hs.Value = PeerId OrElse Not manager.CanAddPeer() Then
                            connection.Dispose()
                            Return
                        End If
                        PeerConnection.WriteHandshake(connection, manager.Torrent.InfoHash, PeerId)
                        manager.RunPeer(connection, remote)
                    Catch ex As Exception
                        connection.Dispose()
                    End Try
                End Sub)
        End Sub

        ''' <summary>
        ''' Runs a piece writer call on the IO loop and waits for it.
        ''' </summary>
        Friend Function RunOnLoop(Of T)(func As Func(Of PieceWriter, T)) As T
            Dim result As T
            MainLoop.Current.QueueWait(Sub() result = func(Writer))
            Return result
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each manager In Torrents
                manager.Stop()
            Next
        End Sub

    End Class

    ''' <summary>
    ''' Reads and writes the wire format on one connection.
    ''' </summary>
    Friend NotInheritable Class PeerConnection
        Friend Const MessageHave As Byte = 4, MessageBitfield As Byte = 5, MessageRequest As Byte = 6, MessagePiece As Byte = 7

        Private Sub New()
        End Sub

        Public Shared Sub WriteHandshake(stream As Stream, infoHash As Byte(), peerId As String)
            Dim data = infoHash.Concat(Encoding.ASCII.GetBytes(peerId.PadRight(20).Substring(0, 20))).ToArray()
            stream.Write(data, 0, data.Length)
            stream.Flush()
        End Sub

        ''' <summary>
        ''' The info hash and the peer id the other side sent.
        ''' </summary>
        Public Shared Function ReadHandshake(stream As Stream) As KeyValuePair(Of Byte(), String)
            Dim data = ReadFully(stream, 40)
            Return New KeyValuePair(Of Byte(), String)(data.Take(20).ToArray(), Encoding.ASCII.GetString(data, 20, 20))
        End Function

        Public Shared Function ReadFully(stream As Stream, count As Integer) As Byte()
            Dim data(count - 1) As Byte
            Dim read = 0
            While read < count
                Dim n = stream.Read(data, read, count - read)
                If n <= 0 Then Throw New EndOfStreamException("The peer closed the connection.")
                read += n
            End While
            Return data
        End Function

        Public Shared Sub WriteMessage(stream As Stream, type As Byte, payload As Byte())
            Dim header = BitConverter.GetBytes(IPAddress.HostToNetworkOrder(payload.Length + 1)).Concat({type}).ToArray()
            SyncLock stream
                stream.Write(header, 0, header.Length)
                stream.Write(payload, 0, payload.Length)
                stream.Flush()
            End SyncLock
        End Sub

        ''' <summary>
        ''' The next message: its type byte and payload.
        ''' </summary>
        Public Shared Function ReadMessage(stream As Stream) As KeyValuePair(Of Byte, Byte())
            Dim length = IPAddress.NetworkToHostOrder(BitConverter.ToInt32(ReadFully(stream, 4), 0))
            If length < 1 Then Throw New InvalidDataException("Bad message length.")
            Dim type = ReadFully(stream, 1)(0)
            Return New KeyValuePair(Of Byte, Byte())(type, ReadFully(stream, length - 1))
        End Function

        Public Shared Function IndexBytes(index As Integer) As Byte()
            Return BitConverter.GetBytes(IPAddress.HostToNetworkOrder(index))
        End Function

        Public Shared Function ReadIndex(payload As Byte()) As Integer
            Return IPAddress.NetworkToHostOrder(BitConverter.ToInt32(payload, 0))
        End Function
    End Class

    ''' <summary>
    ''' A connected peer of one torrent, as the engine info window shows it. This engine neither
    ''' chokes nor encrypts.
    ''' </summary>
    Public Class PeerId
        Friend ReadOnly Stream As Stream
        Private ReadOnly _manager As TorrentManager
        Friend RequestedPiece As Integer = -1

        Public ReadOnly Property Uri As Uri
        Public ReadOnly Property BitField As BitField
        Public ReadOnly Property Monitor As New ConnectionMonitor
        Public ReadOnly Property Encryptor As Object = Nothing
        Public ReadOnly Property AmChoking As Boolean = False
        Public ReadOnly Property IsChoking As Boolean = False

        Friend Sub New(manager As TorrentManager, stream As Stream, uri As Uri)
            _manager = manager
            Me.Stream = stream
            Me.Uri = uri
            BitField = New BitField(manager.Torrent.PieceCount)
        End Sub

        ''' <summary>
        ''' True when the peer has a piece this side lacks.
        ''' </summary>
        Public ReadOnly Property AmInterested As Boolean
            Get
                Return Enumerable.Range(0, BitField.Length).Any(Function(i) BitField(i) AndAlso Not _manager.Bitfield(i))
            End Get
        End Property

        ''' <summary>
        ''' True when this side has a piece the peer lacks.
        ''' </summary>
        Public ReadOnly Property IsInterested As Boolean
            Get
                Return Enumerable.Range(0, BitField.Length).Any(Function(i) _manager.Bitfield(i) AndAlso Not BitField(i))
            End Get
        End Property

        Public ReadOnly Property AmRequestingPiecesCount As Integer
            Get
                Return If(RequestedPiece >= 0, 1, 0)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Uri.ToString()
        End Function
    End Class

    ''' <summary>
    ''' One torrent in the engine: the pieces held (Bitfield), its trackers and its peers. Pieces
    ''' are fetched in order from PriorityPiece on, then from the start.
    ''' </summary>
    Public Class TorrentManager

        Private ReadOnly _syncRoot As New Object
        Private ReadOnly _peers As New List(Of PeerId)
        Private ReadOnly _requested As New HashSet(Of Integer)
        Private ReadOnly _trackers As List(Of Tracker.Tracker)
        Private _announceTimer As Timer
        Private _halfOpen As SemaphoreSlim
        Private _stopped As Boolean

        Public Event PeerConnected As EventHandler
        Public Event PeerDisconnected As EventHandler
        Public Event PieceHashed As EventHandler(Of PieceHashedEventArgs)

        Public ReadOnly Property Torrent As Torrent
        Public ReadOnly Property SavePath As String
        Public ReadOnly Property Bitfield As BitField
        Public ReadOnly Property Monitor As New ConnectionMonitor
        Public Property State As TorrentState
        Public Property Engine As ClientEngine
        Public Property PriorityPiece As Integer

        Public Sub New(torrent As Torrent, savePath As String, trackers As IEnumerable(Of Tracker.Tracker))
            Me.Torrent = torrent
            Me.SavePath = savePath
            _trackers = trackers.ToList()
            Bitfield = New BitField(torrent.PieceCount)
        End Sub

        Public ReadOnly Property Complete As Boolean
            Get
                SyncLock _syncRoot
                    Return Bitfield.AllTrue
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' The share of pieces held, 0 to 100.
        ''' </summary>
        Public ReadOnly Property Progress As Double
            Get
                Return Bitfield.PercentComplete
            End Get
        End Property

        Public Function GetPeers() As List(Of PeerId)
            SyncLock _syncRoot
                Return _peers.ToList()
            End SyncLock
        End Function

        Private Function CreateIO(pieceIndex As Integer, buffer As Byte()) As BufferedIO
            Return New BufferedIO(New ArraySegment(Of Byte)(buffer, 0, Torrent.GetPieceLength(pieceIndex)), pieceIndex, 0,
                                  Torrent.GetPieceLength(pieceIndex), Torrent.PieceLength, Torrent.Files, SavePath, False)
        End Function

        ''' <summary>
        ''' Reads the pieces already written, keeps those whose hash checks out, then announces to
        ''' the trackers and connects to the peers they name.
        ''' </summary>
        Public Sub Start()
            If _stopped Then Return
            State = TorrentState.Hashing
            _halfOpen = New SemaphoreSlim(Math.Max(1, Engine.Settings.GlobalMaxHalfOpenConnections))
            Dim buffer(Torrent.PieceLength - 1) As Byte
            For i = 0 To Torrent.PieceCount - 1
                If _stopped Then Return
                Dim io = CreateIO(i, buffer)
                Dim read = Engine.RunOnLoop(Function(w) w.ReadChunk(io))
                If read = io.Count AndAlso Torrent.IsValidPiece(i, buffer, read) Then Bitfield(i) = True
            Next
            SyncLock _syncRoot
                If _stopped Then Return
                State = If(Bitfield.AllTrue, TorrentState.Seeding, TorrentState.Downloading)
                For Each t In _trackers
                    AddHandler t.AnnounceComplete, AddressOf OnAnnounceComplete
                Next
                Announce(TorrentEvent.Started)
                Dim interval = If(_trackers.Count > 0, _trackers.Min(Function(t) t.UpdateInterval), TimeSpan.FromMinutes(30))
                _announceTimer = New Timer(Sub() Announce(TorrentEvent.None), Nothing, interval, interval)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Tells the trackers the torrent stops and closes every peer connection.
        ''' </summary>
        Public Sub [Stop]()
            Dim wasRunning As Boolean
            SyncLock _syncRoot
                If _stopped Then Return
                _stopped = True
                wasRunning = State <> TorrentState.Stopped
                State = TorrentState.Stopped
            End SyncLock
            Engine.Unregister(Me)
            If Not wasRunning Then Return
            If _announceTimer IsNot Nothing Then _announceTimer.Dispose()
            Announce(TorrentEvent.Stopped)
            For Each t In _trackers
                RemoveHandler t.AnnounceComplete, AddressOf OnAnnounceComplete
            Next
            For Each peer In GetPeers()
                peer.Stream.Dispose()
            Next
        End Sub

        Private Sub Announce(clientEvent As TorrentEvent)
            Dim left = Enumerable.Range(0, Torrent.PieceCount).Where(Function(i) Not Bitfield(i)).Sum(Function(i) CLng(Torrent.GetPieceLength(i)))
            For Each t In _trackers.Where(Function(x) x.CanAnnounce)
                t.Announce(New AnnounceParameters With {
                    .Infohash = Torrent.InfoHash, .PeerId = Engine.PeerId, .Port = Engine.Settings.ListenPort,
                    .BytesDownloaded = Monitor.DataBytesDownloaded, .BytesUploaded = Monitor.DataBytesUploaded,
                    .BytesLeft = left, .ClientEvent = clientEvent}, Me)
            Next
        End Sub

        Private Sub OnAnnounceComplete(sender As Object, e As AnnounceResponseEventArgs)
            If Not e.Successful OrElse State = TorrentState.Stopped Then Return
            For Each peer In e.Peers
                Dim uri = peer.ConnectionUri
                If GetPeers().Any(Function(p) p.Uri = uri) OrElse Not CanAddPeer() Then Continue For
                ThreadPool.QueueUserWorkItem(Sub() ConnectTo(uri))
            Next
        End Sub

        Friend Function CanAddPeer() As Boolean
            Return State <> TorrentState.Stopped AndAlso Engine.Torrents.Sum(Function(m) m.GetPeers().Count) < Engine.Settings.GlobalMaxConnections
        End Function

        Private Sub ConnectTo(uri As Uri)
            Dim stream As Stream = Nothing
            _halfOpen.Wait()
            Try
                stream = Engine.PeerConnector(uri)
                PeerConnection.WriteHandshake(stream, Torrent.InfoHash, Engine.PeerId)
                Dim hs = PeerConnection.ReadHandshake(stream)
                If Not hs.Key.SequenceEqual(Torrent.InfoHash) OrElse hs.Value = Engine.PeerId Then
                    stream.Dispose()
                    Return
                End If
            Catch ex As Exception
                If stream IsNot Nothing Then stream.Dispose()
                Return
            Finally
                _halfOpen.Release()
            End Try
            RunPeer(stream, uri)
        End Sub

        ''' <summary>
        ''' Serves one connected peer on the calling thread until the connection ends.
        ''' </summary>
        Friend Sub RunPeer(stream As Stream, uri As Uri)
            Dim peer As New PeerId(Me, stream, uri)
            SyncLock _syncRoot
                _peers.Add(peer)
            End SyncLock
            RaiseEvent PeerConnected(Me, EventArgs.Empty)
            Try
                Dim bits(Bitfield.Length \ 8) As Byte
                SyncLock _syncRoot
                    For i = 0 To Bitfield.Length - 1
                        If Bitfield(i) Then bits(i \ 8) = bits(i \ 8) Or CByte(&H80 >> (i Mod 8))
                    Next
                End SyncLock
                Send(peer, PeerConnection.MessageBitfield, bits, 0)
                Do
                    Dim message = PeerConnection.ReadMessage(stream)
                    Dim payload = message.Value
                    Select Case message.Key
                        Case PeerConnection.MessageBitfield
                            peer.Monitor.Received(0, payload.Length + 5)
                            For i = 0 To peer.BitField.Length - 1
                                peer.BitField(i) = (payload(i \ 8) And (&H80 >> (i Mod 8))) <> 0
                            Next
                        Case PeerConnection.MessageHave
                            peer.Monitor.Received(0, 9)
                            peer.BitField(PeerConnection.ReadIndex(payload)) = True
                        Case PeerConnection.MessageRequest
                            peer.Monitor.Received(0, 9)
                            ServePiece(peer, PeerConnection.ReadIndex(payload))
                        Case PeerConnection.MessagePiece
                            ReceivePiece(peer, PeerConnection.ReadIndex(payload), payload)
                    End Select
                    RequestNext(peer)
                Loop
            Catch ex As Exception
            Finally
                stream.Dispose()
                SyncLock _syncRoot
                    _peers.Remove(peer)
                    _requested.Remove(peer.RequestedPiece)
                End SyncLock
                RaiseEvent PeerDisconnected(Me, EventArgs.Empty)
                ' A piece this peer left unanswered goes to the others.
                For Each other In GetPeers()
                    RequestNext(other)
                Next
            End Try
        End Sub

        Private Sub Send(peer As PeerId, type As Byte, payload As Byte(), dataBytes As Integer)
            PeerConnection.WriteMessage(peer.Stream, type, payload)
            peer.Monitor.Sent(dataBytes, payload.Length + 5 - dataBytes)
            Monitor.Sent(dataBytes, payload.Length + 5 - dataBytes)
            Engine.UploadMonitor.Sent(dataBytes, 0)
        End Sub

        Private Sub ServePiece(peer As PeerId, index As Integer)
            If index < 0 OrElse index >= Bitfield.Length OrElse Not Bitfield(index) Then Return
            Engine.UploadLimiter.Wait(Function() Engine.Settings.GlobalMaxUploadSpeed, Function() Engine.UploadMonitor.DataBytesUploaded)
            Dim buffer(Torrent.PieceLength - 1) As Byte
            Dim io = CreateIO(index, buffer)
            Dim read = Engine.RunOnLoop(Function(w) w.ReadChunk(io))
            Send(peer, PeerConnection.MessagePiece, PeerConnection.IndexBytes(index).Concat(buffer.Take(read)).ToArray(), read)
        End Sub

        ''' <summary>
        ''' Checks a piece against its hash and writes it; a peer that sends a bad piece is
        ''' dropped.
        ''' </summary>
        Private Sub ReceivePiece(peer As PeerId, index As Integer, payload As Byte())
            Dim data(payload.Length - 5) As Byte
            Buffer.BlockCopy(payload, 4, data, 0, data.Length)
            peer.Monitor.Received(data.Length, 9)
            Monitor.Received(data.Length, 9)
            Engine.DownloadMonitor.Received(data.Length, 0)
            If index <> peer.RequestedPiece Then Return
            Dim valid = data.Length = Torrent.GetPieceLength(index) AndAlso Torrent.IsValidPiece(index, data, data.Length)
            If valid Then Engine.RunOnLoop(Function(w)
                                               w.Write(CreateIO(index, data))
                                               Return True
                                           End Function)
            SyncLock _syncRoot
                Bitfield(index) = valid
                _requested.Remove(index)
                peer.RequestedPiece = -1
            End SyncLock
            RaiseEvent PieceHashed(Me, New PieceHashedEventArgs(index, valid))
            If Not valid Then Throw New InvalidDataException(String.Format("Piece {0} from {1} fails its hash.", index, peer.Uri))
            For Each other In GetPeers()
                Try
                    Send(other, PeerConnection.MessageHave, PeerConnection.IndexBytes(index), 0)
                Catch ex As Exception
                End Try
            Next
            If Complete AndAlso State = TorrentState.Downloading Then
                State = TorrentState.Seeding
                Announce(TorrentEvent.Completed)
            End If
        End Sub

        ''' <summary>
        ''' Asks the peer for the next piece it has that no one is asked for, unless a request to
        ''' it is still open.
        ''' </summary>
        Private Sub RequestNext(peer As PeerId)
            Dim index = -1
            SyncLock _syncRoot
                If peer.RequestedPiece >= 0 OrElse State = TorrentState.Stopped Then Return
                Dim count = Bitfield.Length
                For n = 0 To count - 1
                    Dim i = (PriorityPiece + n) Mod count
                    If Not Bitfield(i) AndAlso peer.BitField(i) AndAlso Not _requested.Contains(i) Then
                        index = i
                        Exit For
                    End If
                Next
                If index < 0 Then Return
                _requested.Add(index)
                peer.RequestedPiece = index
            End SyncLock
            Engine.DownloadLimiter.Wait(Function() Engine.Settings.GlobalMaxDownloadSpeed, Function() Engine.DownloadMonitor.DataBytesDownloaded)
            Try
                Send(peer, PeerConnection.MessageRequest, PeerConnection.IndexBytes(index), 0)
            Catch ex As Exception
                peer.Stream.Dispose()
            End Try
        End Sub

        Public Overrides Function ToString() As String
            Return Torrent.Name
        End Function

    End Class

End Namespace
