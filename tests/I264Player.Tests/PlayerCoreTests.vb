Imports System.Drawing
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Configuration
Imports TalvoMex.I264Player.Common.Interfaces.Components
Imports TalvoMex.I264Player.MediaHost
Imports TalvoMex.I264Player.MediaReceiver

''' <summary>
''' A 20 s clip with two audio tracks and an English subtitle line a second (made by ffmpeg)
''' and a window with a video container on its own UI thread, as the front end hands it to the
''' player core.
''' </summary>
Public Class PlayerCoreFixture
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "i264player-core-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Clip As String = Path.Combine(Folder, "two tracks.mkv")
    Public Container As Panel
    Private _window As Form
    Private ReadOnly _ui As Thread

    Public Sub New()
        Directory.CreateDirectory(Folder)
        ' Writes 20 SRT cues, one a second. For i = 0 the text is "1", "00:00:00,000 -->
        ' 00:00:01,000", "HHHH" and a blank line, joined with vbLf: {1} is both the cue number and
        ' the end second, {0:00} is the start second.
        IO.File.WriteAllText(Path.Combine(Folder, "lines.srt"), String.Concat(Enumerable.Range(0, 20).Select(Function(i) String.Format("{1}{2}00:00:{0:00},000 --> 00:00:{1:00},000{2}HHHH{2}{2}", i, i + 1, vbLf))))
        ' WorkingDirectory is Folder, so the relative "lines.srt" is found. -map 3 adds the
        ' subtitle stream and tags it with the language eng.
        Dim info As New ProcessStartInfo("ffmpeg", "-v error -y -f lavfi -i testsrc=size=160x120:rate=25:duration=20 -f lavfi -i sine=f=440:d=20 " &
                                         "-f lavfi -i sine=f=880:d=20 -i lines.srt -map 0 -map 1 -map 2 -map 3 -c:v mpeg4 -c:a mp2 -metadata:s:s:0 language=eng """ & Clip & """") With {.UseShellExecute = False, .WorkingDirectory = Folder}
        Using ffmpeg = Process.Start(info)
            ffmpeg.WaitForExit(60000)
        End Using
        Dim shown As New ManualResetEvent(False)
        ' The form runs its own message loop on an STA thread, so Invoke and the video container
        ' have a live UI thread. Container is set on that thread.
        _ui = New Thread(Sub()
                             _window = New Form With {.ClientSize = New Size(320, 240)}
                             Container = New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.Black}
                             _window.Controls.Add(Container)
                             AddHandler _window.Shown, Sub() shown.Set()
                             Application.Run(_window)
                         End Sub)
        _ui.SetApartmentState(ApartmentState.STA)
        _ui.Start()
        ' Waits at most 30 s for the form's Shown event; the result is not checked.
        shown.WaitOne(30000)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Close runs on the UI thread through Invoke, which ends Application.Run so the thread can
        ' be joined.
        _window.Invoke(New MethodInvoker(AddressOf _window.Close))
        _ui.Join(10000)
        Directory.Delete(Folder, True)
    End Sub
End Class

''' <summary>
''' MPlayerCore made as the controller makes it (by type name), playing a clip that 004's
''' HttpMediaHost serves from 010's LocalFileMediaReceiver, through the i264core stand-in.
''' </summary>
Public Class PlayerCoreTests
    Implements IClassFixture(Of PlayerCoreFixture), IDisposable

    Private ReadOnly _fixture As PlayerCoreFixture
    ''' <summary>
    ''' Open sets these in each test. Dispose checks each one for Nothing because a test can fail
    ''' before setting them.
    ''' </summary>
    Private _core As IPlayerCore
    Private _host As IMediaHost
    Private _receiver As IMediaDataReceiver

    Public Sub New(fixture As PlayerCoreFixture)
        _fixture = fixture
    End Sub

    Private Sub Open(host As IMediaHost)
        ' The core is created from its assembly-qualified type name through reflection and used
        ' only through IPlayerCore.
        _core = CType(Activator.CreateInstance(Type.GetType("TalvoMex.I264Player.PlayerCore.MPlayerCore, I264Player.PlayerCore")), IPlayerCore)
        _core.Initialize(_fixture.Container)
        _host = host
        _core.Open(_host, VideoType.Single, 0)
    End Sub

    Private Sub OpenClip()
        _receiver = New LocalFileMediaReceiver()
        _receiver.Initialize(_fixture.Clip)
        ' The receiver stays in a field of its own, so Dispose can dispose it apart from the host.
        Dim host As New HttpMediaHost()
        host.SetReceiver(_receiver)
        Open(host)
        WaitFor(Function() _core.State = PlayerState.Playing AndAlso _core.Position > 0.5, "playing")
    End Sub

    Private Shared Sub WaitFor(condition As Func(Of Boolean), what As String, Optional seconds As Integer = 20)
        ' Shared wait with a default of 20 s.
        TestSupport.WaitFor(condition, what, seconds)
    End Sub

    ''' <summary>
    ''' The engine process the core drives now (MplayerProcess is internal to the core).
    ''' </summary>
    Private Function Engine() As Object
        ' Returns Nothing when the core has no engine, which the missing-file test asserts.
        Return _core.GetType().GetProperty("_mplayerProcess", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(_core)
    End Function

    Private Function EngineProperty(name As String) As String
        Return CStr(Engine().QueryProperty(name))
    End Function

    ''' <summary>
    ''' GetProcessById throws ArgumentException once no process has that id, and that also counts as
    ''' ended.
    ''' </summary>
    Private Shared Function Ended(processId As Integer) As Boolean
        Try
            Return Process.GetProcessById(processId).HasExited
        Catch ex As ArgumentException
            Return True
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Disposed in the reverse order of creation: core, then host, then receiver.
        If _core IsNot Nothing Then _core.Dispose()
        If _host IsNot Nothing Then _host.Dispose()
        If _receiver IsNot Nothing Then _receiver.Dispose()
    End Sub

    <Fact>
    Public Sub PlaysIntoTheContainerUntilStopped()
        OpenClip()
        Dim position = _core.Position
        ' Requires at least another half second of playback after the reading taken once OpenClip
        ' returns.
        WaitFor(Function() _core.Position > position + 0.5, "the position to advance")
        ' Precision 0 compares the two values rounded to whole numbers.
        Assert.Equal(20.0, _core.TotalDuration, 0)

        ' The engine draws the test picture into the container's window.
        Dim picture As New Bitmap(_fixture.Container.Width, _fixture.Container.Height)
        ' PointToScreen runs on the UI thread through Invoke, and the screen is copied from that
        ' point at the container's size.
        Dim origin = CType(_fixture.Container.Invoke(Function() _fixture.Container.PointToScreen(Point.Empty)), Point)
        Using g = Graphics.FromImage(picture)
            g.CopyFromScreen(origin, Point.Empty, picture.Size)
        End Using
        ' Every fourth pixel in each direction is sampled. More than 8 distinct colours means a
        ' picture is drawn, not the plain black panel.
        Dim colours As New HashSet(Of Integer)
        For x = 0 To picture.Width - 1 Step 4
            For y = 0 To picture.Height - 1 Step 4
                colours.Add(picture.GetPixel(x, y).ToArgb())
            Next
        Next
        Assert.True(colours.Count > 8, "The container shows " & colours.Count & " colours")

        ' The engine's process id is read before Stop, so the test can check afterwards that the
        ' process has ended.
        Dim engineId = CType(Engine().Process, Process).Id
        Assert.Equal(New Size(160, 120), _core.VideoSize)
        _core.Stop()
        Assert.Equal(PlayerState.Stopped, _core.State)
        Assert.True(Ended(engineId))
        ' The video size is still 160x120 after Stop.
        Assert.Equal(New Size(160, 120), _core.VideoSize)
    End Sub

    <Fact>
    Public Sub PausesResumesAndSeeks()
        OpenClip()
        _core.Pause()
        WaitFor(Function() _core.State = PlayerState.Paused, "paused")
        Dim pausedAt = _core.Position
        Thread.Sleep(1000)
        ' Precision 1 means the position has not moved by more than rounding to one decimal place
        ' during the second of pause.
        Assert.Equal(pausedAt, _core.Position, 1)

        _core.Play()
        WaitFor(Function() _core.State = PlayerState.Playing AndAlso _core.Position > pausedAt + 0.3, "playing again")

        ' The seek target is 12 s. The wait requires playing past 12.2, and the range up to 16
        ' leaves time for the waits.
        _core.Position = 12
        WaitFor(Function() _core.State = PlayerState.Playing AndAlso _core.Position > 12.2, "playing after the seek")
        Assert.InRange(_core.Position, 12.0, 16.0)
    End Sub

    <Fact>
    Public Sub ChangesVolumeMuteAudioTrackAndBrightness()
        OpenClip()
        _core.Volume = 40
        WaitFor(Function() Math.Abs(Double.Parse(EngineProperty("volume")) - 40) < 1, "the volume")
        _core.Muted = True
        WaitFor(Function() EngineProperty("mute") = "yes", "mute")
        _core.ToggleMute()
        ' Both the engine's mute property and the core's Muted must reflect the toggle.
        WaitFor(Function() EngineProperty("mute") = "no" AndAlso Not _core.Muted, "unmute")

        ' The clip holds two audio streams, so two infos are expected.
        Assert.Equal(2, _core.GetAudioInfos().Length)
        _core.CurrentAudioTrackId = 1
        WaitFor(Function() _core.CurrentAudioTrackId = 1, "the second audio track")

        _core.Brightness = 30
        Assert.Equal(30, _core.Brightness)
        _core.Volume = 100
    End Sub

    ''' <summary>
    ''' Rotated on a thread whose culture writes decimals with a comma, as the engine does not.
    ''' </summary>
    <Fact>
    Public Sub RotatingRestartsTheEngineAtTheSamePosition()
        OpenClip()
        ' Waits until at least 3 s have played, so the restart has a position to keep.
        WaitFor(Function() _core.Position > 3, "three seconds played")
        Dim oldEngineId = CType(Engine().Process, Process).Id
        Dim culture = Thread.CurrentThread.CurrentCulture
        Try
            ' de-DE writes 3.5 as "3,5". The restart must still resume between 3 and 7 s.
            Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            _core.RotateFlipMode = RotateFlipMode.RotateClockwise90
            WaitFor(Function() _core.State = PlayerState.Playing AndAlso Engine().Process IsNot Nothing AndAlso CType(Engine().Process, Process).Id <> oldEngineId, "the new engine")
            ' The old engine's process must be gone once the new one plays.
            Assert.True(Ended(oldEngineId))
            Assert.Contains("rotate=1", CType(Engine().Process, Process).StartInfo.Arguments)
            WaitFor(Function() _core.Position > 3, "the position")
            Assert.InRange(_core.Position, 3.0, 7.0)
        Finally
            Thread.CurrentThread.CurrentCulture = culture
            ' The rotation is set back in the configuration directly, so later tests start
            ' unrotated.
            ConfigurationManager.GetConfiguration(Of PlayerCore.MPlayerConfiguration)().RotateFlipMode = RotateFlipMode.Normal
        End Try
    End Sub

    <Fact>
    Public Sub TakesAScreenshotIntoANewFolder()
        OpenClip()
        ' "new folder" does not exist yet, and the screenshot is expected to appear inside it
        ' anyway.
        Dim file = Path.Combine(_fixture.Folder, "new folder", "shot.png")
        _core.TakeScreenShot(file)
        WaitFor(Function() IO.File.Exists(file), "the screenshot")
        Using picture = Image.FromFile(file)
            ' The clip is 160x120, so each side of the screenshot must be at least 120.
            Assert.True(picture.Width >= 120 AndAlso picture.Height >= 120)
        End Using
    End Sub

    ''' <summary>
    ''' Takes a screenshot and counts its red pixels below the clip's 120 rows, which the engine
    ''' centres in a taller frame (-vf expand) for the subtitle to go below.
    ''' </summary>
    Private Function RedSubtitlePixels() As Integer
        Dim file = Path.Combine(_fixture.Folder, "subtitle.png")
        ' The old screenshot is deleted first, so the wait sees only the new file. File.Delete
        ' does nothing when the file is missing.
        IO.File.Delete(file)
        _core.TakeScreenShot(file)
        WaitFor(Function() IO.File.Exists(file), "the screenshot")
        Dim count = 0
        Using picture As New Bitmap(file)
            ' Starts at the first row below the centred clip. For a 160x160 frame, (160 + 120) \ 2
            ' = 140, so rows 140 to 159 are scanned.
            For y = (picture.Height + 120) \ 2 To picture.Height - 1
                For x = 0 To picture.Width - 1
                    Dim c = picture.GetPixel(x, y)
                    ' A pixel counts as red when R is over 60 and more than twice G + B. CInt
                    ' makes the sum an Integer, because adding two Bytes in VB can overflow.
                    If c.R > 60 AndAlso c.R > 2 * (CInt(c.G) + c.B) Then count += 1
                Next
            Next
        End Using
        Return count
    End Function

    <Fact>
    Public Sub DrawsTheSelectedSubtitleTrackInItsColourAndSize()
        ' The colour is set before OpenClip, so the engine starts drawing subtitles in red.
        ' Finally resets and applies the defaults.
        ConfigurationManager.GetConfiguration(Of PlayerCore.MPlayerConfiguration)().SubtitleSettings.Color = Color.Red
        Try
            OpenClip()
            ' The clip has exactly one subtitle stream, tagged "eng" by ffmpeg.
            Assert.Equal("eng", _core.GetSubtitleInfos().Single().Language)
            _core.CurrentSubtitleTrackId = 0
            Dim count = 0
            ' Keeps the count from the first screenshot that shows red, and a size of 10 must then
            ' give more than twice as many red pixels.
            WaitFor(Function()
                        count = RedSubtitlePixels()
                        Return count > 0
                    End Function, "the subtitle")
            _core.SubtitleSettings.Size = 10
            WaitFor(Function() RedSubtitlePixels() > 2 * count, "the larger subtitle")
        Finally
            _core.SubtitleSettings.ResetToDefault()
            _core.SubtitleSettings.ApplySettings()
        End Try
    End Sub

    <Fact>
    Public Sub AMissingFileEndsStoppedAndTheEngineGone()
        ' The path does not exist, so the core must end Stopped and leave no engine behind.
        Open(New ExternalUrlMediaHost(Path.Combine(_fixture.Folder, "missing.mkv")))
        WaitFor(Function() _core.State = PlayerState.Stopped, "stopped")
        Assert.Null(Engine())
    End Sub

    <Fact>
    Public Sub SubtitleSettingsApplyToTheEngineAndReset()
        OpenClip()
        Dim settings = _core.SubtitleSettings
        Try
            settings.Size = 3
            WaitFor(Function() Math.Abs(Double.Parse(EngineProperty("sub_scale")) - 0.6) < 0.01, "the subtitle scale")
            settings.Position = 50
            ' The English family name is read through GDI+ (libgdiplus on Mono).
            settings.Font = FontFamily.GenericSansSerif.Name
            Assert.Equal(FontFamily.GenericSansSerif.Name, settings.Font)
            settings.ApplySettings()
            ' Reload rereads the saved file, so the asserts that follow see the values from disk.
            ConfigurationManager.Reload()
            Assert.Equal(3.0, _core.SubtitleSettings.Size)
            Assert.Equal(50, _core.SubtitleSettings.Position)

            ' ResetToDefault alone sets size 5, position 90 and automatic alignment. The engine's
            ' scale goes back to 1 without ApplySettings.
            _core.SubtitleSettings.ResetToDefault()
            Assert.Equal(5.0, _core.SubtitleSettings.Size)
            Assert.Equal(90, _core.SubtitleSettings.Position)
            Assert.Equal(SubtitleAlignment.Auto, _core.SubtitleSettings.Alignment)
            WaitFor(Function() Math.Abs(Double.Parse(EngineProperty("sub_scale")) - 1) < 0.01, "the default subtitle scale")
        Finally
            _core.SubtitleSettings.ResetToDefault()
            _core.SubtitleSettings.ApplySettings()
        End Try
    End Sub
End Class
