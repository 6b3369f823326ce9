Imports System.Net
Imports log4net
Imports MonoTorrent.Client
Imports MonoTorrent.Common
Imports MonoTorrent.Udt
Imports MonoTorrent.Udt.Client
Imports MonoTorrent.Udt.NatTraversal
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Configuration
Imports TalvoMex.I264Player.Common.Diagnostics
Imports TalvoMex.I264Player.Common.Interfaces.Components

''' <summary>
''' Receives a movie over BitTorrent. The torrent of UdtBitTorrentMediaReceiverInitData joins one
''' engine shared by every receiver of the process: peers come from the UDT trackers it names and
''' are reached over UDT, through its NAT traversal server when a direct connection fails, and
''' pieces are cached through CacheDiskWriter, LoggingDiskWriter and ObfuscatedFileNameDiskWriter.
''' Each piece is one block. The engine follows UdtBitTorrentConfiguration.
''' </summary>
Public Class UdtBitTorrentMediaReceiver
    Inherits PlayerComponentBase
    Implements IMediaDataReceiver

    Private Shared ReadOnly _log As ILog = LoggingUtils.GetLog(GetType(UdtBitTorrentMediaReceiver))
    ''' <summary>
    ''' Guards the shared fields below: the engine, its cache writer, and the NAT client with its
    ''' server.
    ''' </summary>
    Private Shared ReadOnly _syncRoot As New Object
    ''' <summary>
    ''' Created once by EnsureEngine, never replaced, and shared by every receiver of the process.
    ''' </summary>
    Private Shared _engine As ClientEngine
    ''' <summary>
    ''' The outermost layer of the writer chain; ReadBlock reads pieces through it and Dispose
    ''' flushes it.
    ''' </summary>
    Private Shared _cacheWriter As CacheDiskWriter
    Private Shared _natClient As NatTraversalClient
    ''' <summary>
    ''' Replaced together with _natClient, so UseNatTraversalServer can skip a server it already
    ''' uses.
    ''' </summary>
    Private Shared _natServer As IPEndPoint

    Private _manager As TorrentManager
    ''' <summary>
    ''' Set by ReceiveBlock; 0 until the first request.
    ''' </summary>
    Private _lastRequestedBlock As Integer

    Public Event BlockReceived As EventHandler(Of BlockReceivedEventArgs) Implements IMediaDataReceiver.BlockReceived
    Public Event DownloadComplete As EventHandler Implements IMediaDataReceiver.DownloadComplete
    Public Event DataIntegrityError As EventHandler Implements IMediaDataReceiver.DataIntegrityError
    Public Event DataCorruptionError As EventHandler Implements IMediaDataReceiver.DataCorruptionError

    ''' <summary>
    ''' The torrents of every receiver in this process, for the engine info window.
    ''' </summary>
    Public Shared ReadOnly Property Torrents As IList(Of TorrentManager)
        Get
            SyncLock _syncRoot
                ' Before any receiver has initialized, this is a new empty list; after that it is
                ' the engine's own list.
                Return If(_engine Is Nothing, New List(Of TorrentManager), _engine.Torrents)
            End SyncLock
        End Get
    End Property

    Private Shared Sub EnsureEngine()
        SyncLock _syncRoot
            ' The lock and this check run the rest only once per process, so the
            ' ConfigurationUpdated handler is added only once. The UDT port and packet size are
            ' set before the listener starts. ApplyConfiguration comes last because it writes
            ' _engine.Settings and reads the port set here.
            If _engine IsNot Nothing Then Return
            Dim diskWriter As New ObfuscatedFileNameDiskWriter()
            AddHandler diskWriter.DiskFull, Sub(sender, e) _log.ErrorFormat("{0} {1}", My.Resources.String_DiskFullMessage, e.Path)
            _cacheWriter = New CacheDiskWriter(New LoggingDiskWriter(diskWriter))
            ' Outgoing peer connections go through ConnectPeer, so they use UDT.
            _engine = New ClientEngine(New EngineSettings(), _cacheWriter) With {.PeerConnector = AddressOf ConnectPeer}
            Dim config = ConfigurationManager.GetConfiguration(Of UdtBitTorrentConfiguration)()
            UdtSocketManager.LocalPort = config.Port
            UdtSocketManager.MaxPacketSize = config.MaxPacketSize
            UdtSocketListenerManager.RegisterProcessor(New UdtSocketProcessor(AddressOf AcceptPeer))
            UdtSocketListenerManager.Start()
            ApplyConfiguration()
            AddHandler ConfigurationManager.ConfigurationUpdated, Sub(sender, e) ApplyConfiguration()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Hands UdtBitTorrentConfiguration's limits to the engine; runs again on every configuration
    ''' update.
    ''' </summary>
    Private Shared Sub ApplyConfiguration()
        Dim config = ConfigurationManager.GetConfiguration(Of UdtBitTorrentConfiguration)()
        With _engine.Settings
            .GlobalMaxConnections = config.MaxConnections
            .GlobalMaxHalfOpenConnections = config.MaxHalfOpenConnections
            ' Converts KB/s to bytes per second: 512 becomes 524288.
            .GlobalMaxDownloadSpeed = config.MaxDownloadKBPS * 1024
            .GlobalMaxUploadSpeed = config.MaxUploadKBPS * 1024
            ' Kept equal to the UDT port that EnsureEngine set from the configuration.
            .ListenPort = UdtSocketManager.LocalPort
        End With
    End Sub

    Private Shared Function ConnectPeer(uri As Uri) As IO.Stream
        ' Only the first address that the host resolves to is tried.
        Dim remote As New IPEndPoint(Dns.GetHostAddresses(uri.Host).First(), uri.Port)
        Dim socket = UdtSocketManager.CreateSocket()
        Try
            socket.Connect(remote)
        Catch ex As Exception
            socket.Close()
            Dim natClient = _natClient
            socket = If(natClient Is Nothing, Nothing, natClient.TryNatTraverse(remote))
            ' With no NAT client, or when traversal gives no socket, this rethrows the original
            ' connect error.
            If socket Is Nothing Then Throw
        End Try
        Return New Global.UDT.UDTStream(socket)
    End Function

    Private Shared Function AcceptPeer(socket As Global.UDT.UDTSocket) As Boolean
        Dim remote = DirectCast(socket.RemoteEndPoint, IPEndPoint)
        ' Builds the peer Uri from the remote address and port with the UDT peer scheme, then
        ' hands the stream to the engine. Returning True accepts the socket.
        _engine.HandleIncoming(New Global.UDT.UDTStream(socket), New Uri(String.Format("{0}://{1}:{2}", UdtSupport.DEFAULT_PROTOCOL_SCHEME_FOR_PEERS, remote.Address, remote.Port)))
        Return True
    End Function

    ''' <summary>
    ''' Registers with the NAT traversal server the init data names, and remembers it in the
    ''' configuration.
    ''' </summary>
    Private Shared Sub UseNatTraversalServer(address As String, port As Integer)
        ' An empty address keeps whatever server is already in use.
        If String.IsNullOrEmpty(address) Then Return
        Dim server As New IPEndPoint(Dns.GetHostAddresses(address).First(), port)
        SyncLock _syncRoot
            ' The same endpoint changes nothing, and the configuration is not written again.
            ' Otherwise the old client is disposed before the new one replaces it.
            If server.Equals(_natServer) Then Return
            If _natClient IsNot Nothing Then _natClient.Dispose()
            _natClient = New NatTraversalClient(server)
            _natServer = server
        End SyncLock
        Dim config = ConfigurationManager.GetConfiguration(Of UdtBitTorrentConfiguration)()
        config.LastNatTraversalServerAddress = address
        ' CUShort throws OverflowException for a port outside 0..65535.
        config.LastNatTraversalServerPort = CUShort(port)
    End Sub

    Public Sub Initialize(ByVal initData As Object) Implements IMediaDataReceiver.Initialize
        Dim data = TryCast(initData, UdtBitTorrentMediaReceiverInitData)
        ' Bad init data is rejected before EnsureEngine, so it never starts the engine.
        If data Is Nothing OrElse data.TorrentData Is Nothing Then
            Throw New ArgumentException("initData must be a UdtBitTorrentMediaReceiverInitData with torrent data.", "initData")
        End If
        EnsureEngine()
        UseNatTraversalServer(data.NatTraversalServerAddress, data.NatTraversalServerPort)

        ' A missing tracker list gives no trackers. Each address must parse as an absolute Uri.
        Dim trackers = If(data.TrackerAddresses, New String() {}).Select(Function(a) CType(New UdtTrackerClient(New Uri(a)), MonoTorrent.Client.Tracker.Tracker))
        Dim manager As New TorrentManager(Torrent.Load(data.TorrentData), CacheManager.CacheDirectory, trackers)
        ' The handler is attached before Register and Start, so no hash result of this torrent is
        ' missed.
        AddHandler manager.PieceHashed, AddressOf OnPieceHashed
        _engine.Register(manager)
        _manager = manager
        Log.InfoFormat("Starting torrent {0}", manager)
        ' A movie found whole in the cache is complete as soon as its pieces are checked.
        Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   manager.Start()
                                                   If manager.Complete Then RaiseEvent DownloadComplete(Me, EventArgs.Empty)
                                               End Sub)
    End Sub

    Private Sub OnPieceHashed(sender As Object, e As PieceHashedEventArgs)
        ' A failed piece raises only DataIntegrityError. A passed piece is reported as a block
        ' with the same index, since each piece is one block.
        If Not e.HashPassed Then
            RaiseEvent DataIntegrityError(Me, EventArgs.Empty)
            Return
        End If
        RaiseEvent BlockReceived(Me, New BlockReceivedEventArgs(e.PieceIndex))
        If _manager.Complete Then RaiseEvent DownloadComplete(Me, EventArgs.Empty)
    End Sub

    Public ReadOnly Property BlockSize() As Integer Implements IMediaDataReceiver.BlockSize
        Get
            Return _manager.Torrent.PieceLength
        End Get
    End Property

    Public ReadOnly Property FileLength() As Long Implements IMediaDataReceiver.FileLength
        Get
            Return _manager.Torrent.Size
        End Get
    End Property

    Public ReadOnly Property MimeType() As String Implements IMediaDataReceiver.MimeType
        Get
            Return "application/octet-stream"
        End Get
    End Property

    Public ReadOnly Property LastRequestedBlock() As Integer Implements IMediaDataReceiver.LastRequestedBlock
        Get
            Return _lastRequestedBlock
        End Get
    End Property

    Public ReadOnly Property PercentCompleted() As Double Implements IMediaDataReceiver.PercentCompleted
        Get
            ' Progress is a percentage, mapped here to 0..1: 37.5 gives 0.375.
            Return _manager.Progress / 100
        End Get
    End Property

    Public ReadOnly Property DownloadSpeed() As Integer Implements IMediaDataReceiver.DownloadSpeed
        Get
            Return _manager.Monitor.DownloadSpeed
        End Get
    End Property

    Public Function GetBlockCompletionPercentage(ByVal blockIndex As Integer) As Double Implements IMediaDataReceiver.GetBlockCompletionPercentage
        ' Pieces are all or nothing: 1.0 once verified, otherwise 0.0.
        Return If(_manager.Bitfield(blockIndex), 1.0, 0.0)
    End Function

    Public ReadOnly Property DataCorrupted() As Boolean Implements IMediaDataReceiver.DataCorrupted
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property WipReceivedData() As UInt64 Implements IMediaDataReceiver.WipReceivedData
        Get
            ' Taken from the engine's byte monitor, while ReceivedData counts only verified
            ' pieces.
            Return CULng(_manager.Monitor.DataBytesDownloaded)
        End Get
    End Property

    Public ReadOnly Property ReceivedData() As UInt64 Implements IMediaDataReceiver.ReceivedData
        Get
            ' CLng keeps the product from overflowing Integer. For 4 pieces of 262144 bytes in a
            ' file of 1000000 bytes, all present gives 1048576, clamped to 1000000 because the
            ' last piece is short.
            Return CULng(Math.Min(FileLength, CLng(_manager.Bitfield.TrueCount) * BlockSize))
        End Get
    End Property

    Public Sub Cancel() Implements IMediaDataReceiver.Cancel
        _manager.Stop()
    End Sub

    Public ReadOnly Property SaveSupported() As Boolean Implements IMediaDataReceiver.SaveSupported
        Get
            Return True
        End Get
    End Property

    Public Function Save(ByVal path As String) As IO.FileInfo Implements IMediaDataReceiver.Save
        Return Me.SaveBlocks(path)
    End Function

    ''' <summary>
    ''' True when the block is here; otherwise the engine fetches from this block on first, and
    ''' BlockReceived tells when it arrives.
    ''' </summary>
    Public Function ReceiveBlock(ByVal blockIndex As Integer) As Boolean Implements IMediaDataReceiver.ReceiveBlock
        ' Recorded even when the block is already here.
        _lastRequestedBlock = blockIndex
        If _manager.Bitfield(blockIndex) Then Return True
        _manager.PriorityPiece = blockIndex
        Return False
    End Function

    ''' <summary>
    ''' Reads a received block from the cache into buffer at offset; returns its length, or 0
    ''' while the block has not arrived.
    ''' </summary>
    Public Function ReadBlock(ByVal blockIndex As Integer, ByVal buffer() As Byte, ByVal offset As Integer) As Integer Implements IMediaDataReceiver.ReadBlock
        If Not _manager.Bitfield(blockIndex) Then Return 0
        Dim torrent = _manager.Torrent
        ' GetPieceLength gives the shorter length of the last piece; the buffer must hold that
        ' many bytes from offset.
        Dim count = torrent.GetPieceLength(blockIndex)
        ' Reads the whole piece, from its start, out of the torrent's files under SavePath, and
        ' returns what SafeRead returns.
        Return _cacheWriter.SafeRead(New BufferedIO(New ArraySegment(Of Byte)(buffer, offset, count), blockIndex, 0, count,
                                                    torrent.PieceLength, torrent.Files, _manager.SavePath, False), False)
    End Function

    ''' <summary>
    ''' Stops the torrent and writes its cached pieces to the cache file.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The handler is removed first, so no event follows disposal. The flush is queued on the
        ' engine's main loop and waited for. Clearing _manager makes a second Dispose skip this
        ' block. The shared engine and writer stay for other receivers.
        If disposing AndAlso _manager IsNot Nothing Then
            RemoveHandler _manager.PieceHashed, AddressOf OnPieceHashed
            _manager.Stop()
            MainLoop.Current.QueueWait(AddressOf _cacheWriter.ForceFlush)
            _manager = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
