Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports MonoTorrent.Client
Imports MonoTorrent.Common
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Configuration
Imports TalvoMex.I264Player.Common.Interfaces
Imports TalvoMex.I264Player.Controller
Imports TalvoMex.I264Player.MediaReceiver
Imports TalvoMex.I264Player.PlayerFrontEnd
Imports TalvoMex.I264Player.Remoting
Imports TalvoMex.I264Player.Update

''' <summary>
''' Runs in the service host: the names in the engine info window's torrent list ("torrents"), or
''' the download limit the BitTorrent engine was handed ("limit").
''' </summary>
Public Class ServiceHostProbe
    Implements IRemoteFunction

    Public Function Invoke(state As Object) As Object Implements IRemoteFunction.Invoke
        If CStr(state) = "limit" Then
            Dim engine = DirectCast(GetType(UdtBitTorrentMediaReceiver).GetField("_engine", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), ClientEngine)
            Return engine.Settings.GlobalMaxDownloadSpeed
        End If
        Dim window = Application.OpenForms.OfType(Of BTEngineInfo)().FirstOrDefault(Function(f) f.Visible)
        If window Is Nothing Then Return New String() {}
        Dim list = DirectCast(window.Controls("lstTorrents"), ListBox)
        Return window.Invoke(New Func(Of String())(Function() list.Items.Cast(Of Object)().Select(Function(item) item.ToString()).ToArray()))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

''' <summary>
''' An i264:// movie that the stand-in content server's catalogue names UdtBitTorrentMediaReceiver
''' for, played by the controller (ControllerFixture): the server, started on free ports, tracks,
''' seeds over UDT and hosts the NAT traversal server.
''' </summary>
Public Class BitTorrentServerTests
    Implements IClassFixture(Of ControllerFixture), IDisposable

    Private ReadOnly _fixture As ControllerFixture
    Private ReadOnly _controller As DefaultController
    Private ReadOnly _server As Process
    Private ReadOnly _url As String

    Public Sub New(fixture As ControllerFixture)
        _fixture = fixture
        _controller = fixture.Controller
        Dim servicePort = FreePort(False)
        _server = StartMono("I264Server.exe", String.Format("-folder ""{0}"" -port {1} -servicePort {2} -trackerPort {3} -seedPort {4} -natTraversalPort {5}",
            fixture.Folder, FreePort(False), servicePort, FreePort(False), FreePort(True), FreePort(False)), True)
        Assert.StartsWith("Listening", _server.StandardOutput.ReadLine())
        _url = String.Format("i264://127.0.0.1:{0}/ClientServices?id=", servicePort)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _server.Kill()
        _server.WaitForExit(5000)
    End Sub

    Private Shared Function Probe(what As String) As Object
        Using probeFunction = RemotePlayerComponentFactory.CreateComponent(Of IRemoteFunction)(GetType(ServiceHostProbe))
            Return probeFunction.Invoke(what)
        End Using
    End Function

    ''' <summary>
    ''' Sets the limit as the GUI does (INetworkSettings, then ISettingManager.Save) and waits for
    ''' the service host's engine to have it.
    ''' </summary>
    Private Shared Sub SetDownloadLimit(kbps As Integer)
        Dim settings As New NetworkSettings()
        settings.DownloadSpeedLimitKBPS = kbps
        Call New SettingsManager().Save()
        Assert.Equal(kbps, ConfigurationManager.GetConfiguration(Of UdtBitTorrentConfiguration)().MaxDownloadKBPS)
        WaitFor(Function() CInt(Probe("limit")) = kbps * 1024, "the engine's download limit", 30)
    End Sub

    <Fact>
    Public Sub AMovieArrivesOverUdtFromTheSeederAndPlays()
        Dim name = "movie-" & Guid.NewGuid().ToString("N") & ".avi"
        Dim movie = Path.Combine(_fixture.Folder, name)
        Dim info As New ProcessStartInfo("ffmpeg", "-v error -y -f lavfi -i testsrc=size=320x240:rate=25:duration=10 -vf noise=alls=30:allf=t -c:v mpeg4 -b:v 2M """ & movie & """") With {.UseShellExecute = False}
        Using ffmpeg = Process.Start(info)
            ffmpeg.WaitForExit(60000)
        End Using
        Dim version = UpdateServices.CurrentVersion
        File.WriteAllText(Path.Combine(_fixture.Folder, "catalogue.json"), String.Format(
            "{{""movies"": {{""movie"": {{""displayName"": ""Movie"", ""receiverTypeName"": ""TalvoMex.I264Player.MediaReceiver.UdtBitTorrentMediaReceiver, I264Player.MediaReceiver"", " &
            """receiverInitData"": ""{0}"", ""requiredMinimumVersion"": ""{1}"", ""latestVersion"": ""{1}""}}}}}}", name, version))
        Dim cacheFile = Path.Combine(CacheManager.CacheDirectory, ObfuscatedFileNameDiskWriter.ObfuscateFileName(New TorrentFile(name, New FileInfo(movie).Length, 0, 0)))
        Try
            _controller.PlayUrl(_url & "movie")
            WaitFor(Function() _controller.GetPlayerCore().State = PlayerState.Playing, "playing")

            ' The engine info window in the service host lists the movie's torrent.
            _controller.DisplayDebugUI()
            WaitFor(Function() DirectCast(Probe("torrents"), String()).Contains(name), "the torrent in the engine info window", 30)

            ' A limit set through INetworkSettings is saved and reaches the engine; 0 lifts it.
            Try
                SetDownloadLimit(123)
            Finally
                SetDownloadLimit(0)
            End Try

            ' Stopping disposes the receiver, which writes the received pieces to the cache file.
            _controller.Stop()
            WaitFor(Function() _controller.GetPlayerCore().State = PlayerState.Stopped, "stopped")
            WaitFor(Function() File.Exists(cacheFile) AndAlso New FileInfo(cacheFile).Length = New FileInfo(movie).Length, "the cache file")
            Using cached As New FileStream(cacheFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Dim bytes(CInt(cached.Length) - 1) As Byte
                cached.Read(bytes, 0, bytes.Length)
                Assert.Equal(File.ReadAllBytes(movie), bytes)
            End Using
        Finally
            File.Delete(cacheFile)
        End Try
    End Sub
End Class
