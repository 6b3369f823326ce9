Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports ICSharpCode.SharpZipLib.Zip
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Configuration
Imports TalvoMex.I264Player.Controller
Imports Controller = TalvoMex.I264Player.Controller
Imports TalvoMex.I264Player.Update

''' <summary>
''' i264:// URLs played by the controller (ControllerFixture) from the stand-in content server,
''' started on free ports over the fixture's folder, whose catalogue.json each test writes.
''' </summary>
<Collection("ServiceHost")>
Public Class ContentServerTests
    Implements IClassFixture(Of ControllerFixture), IDisposable

    Private ReadOnly _fixture As ControllerFixture
    Private ReadOnly _controller As DefaultController
    Private ReadOnly _server As Process
    ''' <summary>
    ''' _url and _version are Friend, like WriteCatalogue, so DownloadTests can start this server
    ''' and write its catalogue itself.
    ''' </summary>
    Friend ReadOnly _url As String
    Friend ReadOnly _version As Version = UpdateServices.CurrentVersion
    Private ReadOnly _newer As New Version(UpdateServices.CurrentVersion.Major, UpdateServices.CurrentVersion.Minor + 1)

    Public Sub New(fixture As ControllerFixture)
        _fixture = fixture
        _controller = fixture.Controller
        ' Both listeners bind port 0 and are open at the same time, so the system hands out two
        ' different free ports. They are read and released again so that the server can bind them.
        Dim listeners = Enumerable.Range(0, 2).Select(Function(i) New TcpListener(IPAddress.Loopback, 0)).ToList()
        listeners.ForEach(Sub(l) l.Start())
        Dim ports = listeners.Select(Function(l) CType(l.LocalEndpoint, IPEndPoint).Port).ToList()
        listeners.ForEach(Sub(l) l.Stop())
        _server = StartMono("I264Server.exe", String.Format("-folder ""{0}"" -port {1} -servicePort {2}", fixture.Folder, ports(0), ports(1)), True)
        ' ReadLine blocks until the server prints its first line. No test talks to the server
        ' before that line says it is listening.
        Assert.StartsWith("Listening", _server.StandardOutput.ReadLine())
        ' The URL ends in "id=", so each test appends the catalogue key of the movie it wants,
        ' such as "clip".
        _url = String.Format("i264://127.0.0.1:{0}/ClientServices?id=", ports(1))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Killing the server and waiting up to 5 s for it to exit frees its ports before the next
        ' test class starts another server.
        _server.Kill()
        _server.WaitForExit(5000)
    End Sub

    ''' <summary>
    ''' Writes one movie keyed "clip", read from movie.avi by LocalFileMediaReceiver, and an update
    ''' entry whose version is latestVersion. Trial mode is enabled only when trialMinutes &gt; 0.
    ''' The minutes are written in the invariant culture, so 0.05 stays "0.05" in the JSON under any
    ''' locale.
    ''' </summary>
    Friend Sub WriteCatalogue(minimumVersion As Version, latestVersion As Version, trialMinutes As Double, update As String)
        File.WriteAllText(Path.Combine(_fixture.Folder, "catalogue.json"), String.Format(
            "{{""movies"": {{""clip"": {{""displayName"": ""Clip"", ""receiverTypeName"": ""TalvoMex.I264Player.MediaReceiver.LocalFileMediaReceiver, I264Player.MediaReceiver"", ""receiverInitData"": ""{0}"", " &
            """requiredMinimumVersion"": ""{1}"", ""latestVersion"": ""{2}"", ""trialModeParameters"": {{""isEnabled"": {3}, ""minutesLimit"": {4}}}}}}}, " &
            """update"": {{""version"": ""{2}"", ""receiverTypeName"": ""TalvoMex.I264Player.MediaReceiver.LocalFileMediaReceiver, I264Player.MediaReceiver"", ""initData"": ""{5}""}}}}",
            "movie.avi", minimumVersion, latestVersion, If(trialMinutes > 0, "true", "false"), trialMinutes.ToString(Globalization.CultureInfo.InvariantCulture), update))
    End Sub

    <Fact>
    Public Sub TrialMovieStopsAtItsLimitAndTheNextMoviePlaysAfterTheAdvert()
        ' Larger than the preload window (MediaDataReceiverPreloader loads its head and tail blocks).
        Dim info As New ProcessStartInfo("ffmpeg", "-v error -y -f lavfi -i testsrc=size=320x240:rate=25:duration=10 -vf noise=alls=30:allf=t -c:v mpeg4 -b:v 2M movie.avi") With {.UseShellExecute = False, .WorkingDirectory = _fixture.Folder}
        ' The 10 s noisy clip at 2 Mb/s is written into the fixture folder, where the catalogue's
        ' movie.avi points. The test waits up to a minute for ffmpeg to finish.
        Using ffmpeg = Process.Start(info)
            ffmpeg.WaitForExit(60000)
        End Using
        WriteCatalogue(_version, _version, 0.05, "")
        Dim core = _controller.GetPlayerCore()
        ' StateChanged can arrive on other threads, so every read and write of states happens
        ' under the lock on the list.
        Dim states As New List(Of PlayerState)
        Dim exceeded As New ManualResetEvent(False)
        Dim playing As DateTime
        AddHandler core.StateChanged, Sub(sender, e)
                                          SyncLock states
                                              states.Add(e.NewState)
                                          End SyncLock
                                          ' playing keeps the time of the latest change to
                                          ' Playing; the trial limit is measured from it.
                                          If e.NewState = PlayerState.Playing Then playing = DateTime.Now
                                      End Sub
        AddHandler _controller.TrialModeTimeLimitExceeded, Sub(sender, e) exceeded.Set()

        _controller.PlayUrl(_url & "clip")
        WaitFor(Function() core.State = PlayerState.Playing, "playing")
        Assert.True(_controller.IsInTrialMode)
        SyncLock states
            ' IndexOf gives -1 for a missing state. The advert must therefore have been reached,
            ' and no later than Playing. If Playing is missing, the upper bound of -1 also fails
            ' the check.
            Assert.InRange(states.IndexOf(PlayerState.PlayingAD), 0, states.IndexOf(PlayerState.Playing))
        End SyncLock

        Assert.True(exceeded.WaitOne(30000), "the trial limit was not reached")
        ' The catalogue's 0.05 minutes is 3 s of playback. The range of 2.5 to 10 s leaves room
        ' for timer and polling delays.
        Assert.InRange((DateTime.Now - playing).TotalSeconds, 2.5, 10)
        WaitFor(Function() core.State = PlayerState.Stopped, "stopped")
        ' Once the limit has stopped the movie, the controller must have left trial mode.
        Assert.False(_controller.IsInTrialMode)

        ' The stopped core plays the next movie, after the advert again.
        SyncLock states
            ' Clearing the list keeps the second order check to the states of the next movie only.
            states.Clear()
        End SyncLock
        ' A minutes value of 0 writes "isEnabled": false, so the next movie plays outside trial
        ' mode.
        WriteCatalogue(_version, _version, 0, "")
        _controller.PlayUrl(_url & "clip")
        WaitFor(Function() core.State = PlayerState.Playing, "the next movie")
        SyncLock states
            Assert.InRange(states.IndexOf(PlayerState.PlayingAD), 0, states.IndexOf(PlayerState.Playing))
        End SyncLock
        _controller.Stop()
        WaitFor(Function() core.State = PlayerState.Stopped, "the next movie to stop")
    End Sub

    <Fact>
    Public Sub ServerContactSendsErrorReportsAndDownloadsANewerVersion()
        Dim reports = Path.Combine(ConfigurationManager.ProfileDirectory, "errorReports")
        Directory.CreateDirectory(reports)
        ' A fake report in the profile's errorReports folder. Contacting the server must move it
        ' to the server folder's errorReports and remove the profile folder.
        File.WriteAllText(Path.Combine(reports, "errorReport_test.zip"), "report")
        Dim content = Path.Combine(_fixture.Folder, "update")
        Directory.CreateDirectory(content)
        File.WriteAllText(Path.Combine(content, _newer.ToString() & ".zipimmed"), "package")
        ' update.zip holds "<newer version>.zipimmed", taken without recursion from the content
        ' folder. The catalogue names this zip as the update's init data and _newer as the latest
        ' version.
        Call New FastZip().CreateZip(Path.Combine(_fixture.Folder, "update.zip"), content, False, Nothing)
        WriteCatalogue(_version, _newer, 0, "update.zip")
        Dim downloaded = Path.Combine(ConfigurationManager.ProfileDirectory, "update", _newer.ToString() & ".zipimmed")
        Try
            ' Creating the playlist item alone contacts the server; nothing is played.
            _controller.CreatePlayListItem(_url & "clip")

            WaitFor(Function() File.Exists(Path.Combine(_fixture.Folder, "errorReports", "errorReport_test.zip")), "the report at the server")
            WaitFor(Function() Not Directory.Exists(reports), "the report to leave the profile")
            WaitFor(Function() File.Exists(downloaded), "the update package in the profile")
            Assert.Equal("package", File.ReadAllText(downloaded))
        Finally
            ' Removing the profile's update folder keeps the downloaded package from being found
            ' by later runs.
            Directory.Delete(Path.GetDirectoryName(downloaded), True)
        End Try
    End Sub

    <Fact>
    Public Sub AnOutdatedPlayerOrAnUnknownIdEndsInItsMessage()
        ' A required minimum of _newer makes the running player outdated, and the message must
        ' carry the homepage URL.
        WriteCatalogue(_newer, _newer, 0, "")
        Assert.Contains(Controller.My.Resources.HomepageUrl, _fixture.MessageOf(_url & "clip", 60))
        WriteCatalogue(_version, _version, 0, "")
        ' An id missing from the catalogue makes CreatePlayListItem throw. PlayUrl turns the same
        ' failure into the invalid URL message with the full URL filled in.
        Assert.StartsWith("The video ID is invalid.", Assert.Throws(Of ArgumentException)(Function() _controller.CreatePlayListItem(_url & "unknown")).Message)
        Assert.Equal(String.Format(Controller.My.Resources.InvalidUrlMessage, _url & "unknown"), _fixture.MessageOf(_url & "unknown", 60))
    End Sub
End Class
