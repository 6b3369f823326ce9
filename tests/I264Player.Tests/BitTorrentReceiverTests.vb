Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports MonoTorrent.BEncoding
Imports MonoTorrent.Client
Imports MonoTorrent.Client.PieceWriters
Imports MonoTorrent.Client.Tracker
Imports MonoTorrent.Common
Imports TalvoMex.I264Player.Common.Interfaces.Components
Imports TalvoMex.I264Player.MediaReceiver
Imports UDT

''' <summary>
''' UdtBitTorrentMediaReceiver receives a movie from a seeding engine over UDT on 127.0.0.1.
''' The project holds no tracker server (the content server's side), so the test answers the
''' tracker client's requests itself with the seeder's address.
''' </summary>
<Collection("UDT sockets of the process")>
Public Class BitTorrentReceiverTests

    Private Const PieceLength As Integer = 65536
    ''' <summary>
    ''' Milliseconds, and the bound on each wait in these tests.
    ''' </summary>
    Private Const WAIT As Integer = 30000

    ''' <summary>
    ''' Stream.Read may return fewer bytes than asked for, so this loops until count bytes arrive. A
    ''' stream that ends first throws EndOfStreamException, which is also what ends the tracker's
    ''' loop below.
    ''' </summary>
    Private Shared Function ReadFully(stream As Stream, count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Dim read = 0
        While read < count
            Dim n = stream.Read(data, read, count - read)
            If n <= 0 Then Throw New EndOfStreamException()
            read += n
        End While
        Return data
    End Function

    ''' <summary>
    ''' Answers each request frame of UdtTrackerClient (a 4-byte length, then the frame) with a
    ''' bencoded dictionary whose compact "peers" names 127.0.0.1:peerPort, while the frame's
    ''' key=value lines name the info hash.
    ''' </summary>
    Private Shared Function StartTracker(peerPort As Integer, clients As List(Of TcpClient)) As TcpListener
        ' Port 0 lets the system pick a free port, which the caller reads back from LocalEndpoint.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ThreadPool.QueueUserWorkItem(
            Sub()
                Try
                    ' Only one connection is accepted, and it is served until it closes or sends a
                    ' frame without an info hash.
                    Dim accepted = listener.AcceptTcpClient()
                    ' The accepted client is recorded so the test can close it in its Finally
                    ' block, which makes ReadFully throw and ends this thread.
                    clients.Add(accepted)
                    Using client = accepted, stream = client.GetStream()
                        Do
                            ' The length prefix is read in the machine's byte order, as
                            ' BitConverter reads it, and then exactly that many bytes follow.
                            Dim frame = ReadFully(stream, BitConverter.ToInt32(ReadFully(stream, 4), 0))
                            ' The frame's first byte is skipped and the rest is read as UTF-8
                            ' lines split at LF.
                            If Not Text.Encoding.UTF8.GetString(frame, 1, frame.Length - 1).Split(ChrW(10)).Any(Function(line) line.StartsWith("info_hash=", StringComparison.Ordinal)) Then Exit Do
                            Dim answer As New BEncodedDictionary()
                            answer("interval") = New BEncodedNumber(1800)
                            ' A compact peer is the four IPv4 bytes followed by the port, high
                            ' byte first. For example, port 50000 gives 195 and 80, since 195 *
                            ' 256 + 80 = 50000.
                            answer("peers") = New BEncodedString(New Byte() {127, 0, 0, 1, CByte(peerPort >> 8), CByte(peerPort And 255)})
                            answer.Encode(stream)
                        Loop
                    End Using
                Catch ex As Exception
                End Try
            End Sub)
        Return listener
    End Function

    <Fact>
    Public Sub AMovieArrivesFromASeederOverUdtThroughTheCache()
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim movie = Path.Combine(folder, Guid.NewGuid().ToString("N") & ".mkv")
        ' The upper bound is 10 * PieceLength + 1234, so the movie has 10 * 65536 + 1235 bytes,
        ' which is 11 pieces with a 1235-byte last one. Random(11) makes the same bytes on every
        ' run.
        Dim content(10 * PieceLength + 1234) As Byte
        Call New Random(11).NextBytes(content)
        File.WriteAllBytes(movie, content)

        Dim listener As New UDTSocket(AddressFamily.InterNetwork, SocketType.Stream)
        listener.Bind(New IPEndPoint(IPAddress.Loopback, 0))
        listener.Listen(10)
        ' The UDT listener's port becomes both the seeder's ListenPort and the peer address the
        ' tracker hands out.
        Dim seederPort = DirectCast(listener.LocalEndPoint, IPEndPoint).Port
        Dim trackerClients As New List(Of TcpClient)
        Dim tracker = StartTracker(seederPort, trackerClients)
        ' The announce address names the tracker's own port, which was chosen at random.
        Dim torrentData = TorrentCreator.Create(movie, PieceLength, {"udt://127.0.0.1:" & DirectCast(tracker.LocalEndpoint, IPEndPoint).Port & "/announce"})

        Dim seeder As New ClientEngine(New EngineSettings With {.ListenPort = seederPort}, New DiskWriter())
        ' The movie's folder is the save path, and the seeder gets no trackers, so it meets the
        ' receiver only through connections the acceptor hands it.
        Dim seed As New TorrentManager(Torrent.Load(torrentData), folder, New MonoTorrent.Client.Tracker.Tracker() {})
        seeder.Register(seed)
        seed.Start()
        Dim acceptor As New Thread(Sub()
                                       Try
                                           Do
                                               ' The loop ends only through an exception, which is
                                               ' swallowed. As a background thread it does not keep
                                               ' the test process alive.
                                               Dim socket = listener.Accept()
                                               seeder.HandleIncoming(New UDTStream(socket), New Uri("udt://" & socket.RemoteEndPoint.ToString()))
                                           Loop
                                       Catch ex As Exception
                                       End Try
                                   End Sub) With {.IsBackground = True}
        acceptor.Start()

        Dim receiver As New UdtBitTorrentMediaReceiver()
        Dim complete As New ManualResetEvent(False)
        Dim blocks As New List(Of Integer)
        AddHandler receiver.BlockReceived, Sub(s, e)
                                               SyncLock blocks
                                                   blocks.Add(e.BlockIndex)
                                               End SyncLock
                                           End Sub
        AddHandler receiver.DownloadComplete, Sub(s, e) complete.Set()
        Try
            receiver.Initialize(New UdtBitTorrentMediaReceiverInitData With {.TorrentData = torrentData, .TrackerAddresses = Torrent.Load(torrentData).AnnounceUrls})
            ' The length is known from the torrent data as soon as Initialize returns, before any
            ' block arrives.
            Assert.Equal(content.LongLength, receiver.FileLength)
            Assert.True(complete.WaitOne(WAIT))
            Assert.Equal(Enumerable.Range(0, receiver.GetBlockCount()), blocks.OrderBy(Function(b) b))

            Dim received As New MemoryStream()
            Dim buffer(receiver.BlockSize - 1) As Byte
            For i = 0 To receiver.GetBlockCount() - 1
                Assert.True(receiver.ReceiveBlock(i))
                ' The buffer is reused for every block. ReadBlock's return value is how many bytes
                ' to keep, which is 1235 for the last block here.
                received.Write(buffer, 0, receiver.ReadBlock(i, buffer, 0))
            Next
            Assert.Equal(content, received.ToArray())
        Finally
            receiver.Dispose()
            seed.Stop()
            listener.Close()
            tracker.Stop()
            trackerClients.ForEach(Sub(c) c.Close())
        End Try

        Dim cacheFile = Path.Combine(CacheManager.CacheDirectory, ObfuscatedFileNameDiskWriter.ObfuscateFileName(Torrent.Load(torrentData).Files(0)))
        ' FileShare.ReadWrite lets the file open even while another handle still has write access
        ' to it.
        Using stream As New FileStream(cacheFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Assert.Equal(content, ReadFully(stream, content.Length))
        End Using
        ' The cache file sits in the shared cache directory, so the test removes it itself.
        File.Delete(cacheFile)
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' A tracker that can't be reached fails the announce after the tracker client's three
    ''' retries, five seconds apart.
    ''' </summary>
    <Fact>
    Public Sub AnAnnounceToATrackerThatIsDownFails()
        Dim closed As New TcpListener(IPAddress.Loopback, 0)
        closed.Start()
        Dim port = DirectCast(closed.LocalEndpoint, IPEndPoint).Port
        ' The port was just free, and stopping the listener leaves nothing listening on it.
        closed.Stop()
        Dim client As New MonoTorrent.Udt.Client.UdtTrackerClient(New Uri("udt://127.0.0.1:" & port & "/announce"))
        Dim response As AnnounceResponseEventArgs = Nothing
        Dim completed As New ManualResetEvent(False)
        AddHandler client.AnnounceComplete, Sub(s, e)
                                                response = e
                                                completed.Set()
                                            End Sub
        client.Announce(New AnnounceParameters With {.Infohash = New Byte(19) {}, .PeerId = "down", .Port = 1}, Nothing)
        Assert.True(completed.WaitOne(WAIT))
        ' The announce completes, but unsuccessfully, instead of never raising AnnounceComplete.
        Assert.False(response.Successful)
    End Sub

End Class
