' Part of the content server's stand-in (see Program.vb): seeds the catalogue's BitTorrent movies.
' The first time a movie file is asked for, it makes the file's torrent data (TorrentCreator, the
' tracker's address as announce URL), seeds the file from its folder with MonoTorrent's stand-in
' engine over UDT (peers' connections taken on the seeding port through 017's
' UdtSocketListenerManager) and lists itself with the tracker. The player's receiver gets
' UdtBitTorrentMediaReceiverInitData: the torrent data, the tracker and the NAT traversal server.
Imports System.Net
Imports MonoTorrent.Client
Imports MonoTorrent.Client.PieceWriters
Imports MonoTorrent.Common
Imports MonoTorrent.Udt
Imports TalvoMex.I264Player.MediaReceiver
Imports TalvoMex.I264Server.ClientInterfaces
Imports UDT

Public Class Seeder
    Private Const PieceLength As Integer = 256 * 1024
    Private Const ReceiverTypeName As String = "TalvoMex.I264Player.MediaReceiver.UdtBitTorrentMediaReceiver, I264Player.MediaReceiver"

    Private ReadOnly _tracker As Tracker
    Private ReadOnly _natTraversalPort As Integer
    Private ReadOnly _engine As ClientEngine
    Private ReadOnly _seeded As New Dictionary(Of String, UdtBitTorrentMediaReceiverInitData)

    Public Sub New(ByVal port As Integer, ByVal tracker As Tracker, ByVal natTraversalPort As Integer)
        _tracker = tracker
        _natTraversalPort = natTraversalPort
        UdtSocketManager.LocalPort = port
        UdtSocketListenerManager.RegisterProcessor(AddressOf Accept)
        UdtSocketListenerManager.Start()
        _engine = New ClientEngine(New EngineSettings With {.ListenPort = UdtSocketManager.LocalPort}, New DiskWriter())
    End Sub

    Private Function Accept(ByVal socket As UDTSocket) As Boolean
        _engine.HandleIncoming(New UDTStream(socket), New Uri(UdtSupport.DEFAULT_PROTOCOL_SCHEME_FOR_PEERS & "://" & socket.RemoteEndPoint.ToString()))
        Return True
    End Function

    ''' <summary>
    ''' A catalogue entry naming UdtBitTorrentMediaReceiver gets its movie file's init data, the
    ''' file seeded from then on; any other entry stays as it is.
    ''' </summary>
    Public Function Prepare(ByVal movie As ClientInitializationData2) As ClientInitializationData2
        If movie IsNot Nothing AndAlso movie.ReceiverTypeName = ReceiverTypeName Then
            movie.ReceiverInitData = Seed(CStr(movie.ReceiverInitData))
        End If
        Return movie
    End Function

    Private Function Seed(ByVal file As String) As UdtBitTorrentMediaReceiverInitData
        SyncLock _seeded
            Dim data As UdtBitTorrentMediaReceiverInitData = Nothing
            If _seeded.TryGetValue(file, data) Then Return data
            Dim torrentData = TorrentCreator.Create(file, PieceLength, {String.Format("udt://127.0.0.1:{0}/announce", _tracker.Port)})
            Dim manager As New TorrentManager(Torrent.Load(torrentData), Path.GetDirectoryName(file), New MonoTorrent.Client.Tracker.Tracker() {})
            _engine.Register(manager)
            manager.Start()
            _tracker.AddPeer(manager.Torrent.InfoHash, _engine.PeerId, New IPEndPoint(IPAddress.Loopback, UdtSocketManager.LocalPort), 0)
            Console.WriteLine("Seeding {0} on UDT port {1}", file, UdtSocketManager.LocalPort)
            data = New UdtBitTorrentMediaReceiverInitData With {
                .TorrentData = torrentData, .TrackerAddresses = manager.Torrent.AnnounceUrls,
                .NatTraversalServerAddress = "127.0.0.1", .NatTraversalServerPort = _natTraversalPort}
            _seeded.Add(file, data)
            Return data
        End SyncLock
    End Function
End Class
