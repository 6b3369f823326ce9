Imports System.Drawing
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Configuration
Imports TalvoMex.I264Player.Silverlight.Hosting
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Silverlight

''' <summary>
''' The GUI's event sink: a script object of the GUI's that keeps what the host sends it (on the
''' window's thread).
''' </summary>
Public Class RecordingEventSink
    Inherits DispatchObjectImplementerBase
    Implements IPlayerCoreEventSink

    ''' <summary>
    ''' The host fills these lists on the window's thread. The tests read them only through OnUi, on
    ''' that same thread.
    ''' </summary>
    Public ReadOnly States As New List(Of PlayerState)
    Public ReadOnly Positions As New List(Of Double)
    ''' <summary>
    ''' Holds the audio track list as JSON text; it stays Nothing until the first track info
    ''' arrives.
    ''' </summary>
    Public AudioTracks As String

    ''' <summary>
    ''' Only the new state is kept, because the test checks the order of the states received.
    ''' </summary>
    Public Sub OnStateChanged(ByVal oldValue As PlayerState, ByVal newValue As PlayerState) Implements IPlayerCoreEventSink.OnStateChanged
        States.Add(newValue)
    End Sub

    Public Sub OnTrackInfoUpdated(ByVal audioTracks As String, ByVal subtitleTracks As String, ByVal currentAudioTrackId As Integer, ByVal currentSubtitleTrackId As Integer) Implements IPlayerCoreEventSink.OnTrackInfoUpdated
        Me.AudioTracks = audioTracks
    End Sub

    ''' <summary>
    ''' Only the position is kept; the download speed and completion flag are ignored.
    ''' </summary>
    Public Sub UpdatePlayStatus(ByVal position As Double, ByVal downloadSpeed As Integer, ByVal downloadCompleted As Boolean) Implements IPlayerCoreEventSink.UpdatePlayStatus
        Positions.Add(position)
    End Sub

    ''' <summary>
    ''' The remaining interface members are needed only to satisfy IPlayerCoreEventSink, and they do
    ''' nothing.
    ''' </summary>
    Public Sub OnFullScreenVideoAreaMouseMove() Implements IPlayerCoreEventSink.OnFullScreenVideoAreaMouseMove
    End Sub

    Public Sub OnGotFontList(ByVal fontList As String) Implements IPlayerCoreEventSink.OnGotFontList
    End Sub

    Public Sub OnVideoAreaDoubleClick() Implements IPlayerCoreEventSink.OnVideoAreaDoubleClick
    End Sub

    Public Sub UpdateBufferProgress(ByVal progress As Double) Implements IPlayerCoreEventSink.UpdateBufferProgress
    End Sub

    Public Sub OnTrialModeTimeLimitExceeded() Implements IPlayerCoreEventSink.OnTrialModeTimeLimitExceeded
    End Sub
End Class

''' <summary>
''' Posts to a window's thread.
''' </summary>
Public Class WindowContext
    Inherits SynchronizationContext

    Private ReadOnly _window As Control

    Public Sub New(ByVal window As Control)
        _window = window
    End Sub

    ''' <summary>
    ''' Post queues the callback with BeginInvoke and returns at once. Send blocks with Invoke. Both
    ''' run the callback on the thread that owns the window's handle.
    ''' </summary>
    Public Overrides Sub Post(ByVal d As SendOrPostCallback, ByVal state As Object)
        _window.BeginInvoke(d, state)
    End Sub

    Public Overrides Sub Send(ByVal d As SendOrPostCallback, ByVal state As Object)
        _window.Invoke(d, state)
    End Sub
End Class

''' <summary>
''' A 20 s clip with two audio tracks, the second titled a=b "c", made by ffmpeg.
''' </summary>
Public Class TwoTrackClip
    Implements IDisposable

    ''' <summary>
    ''' A unique folder per fixture; Dispose deletes it with the clip and any screenshots taken into
    ''' it.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "i264player-controls-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Url As String

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Dim clip = Path.Combine(Folder, "two tracks.mkv")
        ' The inputs are a 20 s 160x120 test picture at 25 fps and two 20 s sine tones at 440 and
        ' 880 Hz. The three -map options put one video and two audio streams in the file, and
        ' -metadata:s:a:1 sets the title on the second audio stream. The VB doubled quotes and the
        ' backslashes make ffmpeg receive the title a=b "c".
        Using ffmpeg = Process.Start(New ProcessStartInfo("ffmpeg", "-v error -y -f lavfi -i testsrc=size=160x120:rate=25:duration=20 -f lavfi -i sine=f=440:d=20 " &
                                                          "-f lavfi -i sine=f=880:d=20 -map 0 -map 1 -map 2 -c:v mpeg4 -c:a mp2 -metadata:s:a:1 ""title=a=b \""c\"""" """ & clip & """") With {.UseShellExecute = False})
            ' Waits at most 60 s for ffmpeg to write the clip.
            ffmpeg.WaitForExit(60000)
        End Using
        Url = "i264-local:///" & clip
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub
End Class

''' <summary>
''' The GUI's playback controls and settings through IPlayerCore, as the GUI calls them, ending in
''' the engine.
''' </summary>
<Collection("Player")>
Public Class PlayerControlsTests
    Implements IClassFixture(Of Player), IClassFixture(Of TwoTrackClip)

    Private ReadOnly _player As Player
    Private ReadOnly _clip As TwoTrackClip

    Public Sub New(ByVal player As Player, ByVal clip As TwoTrackClip)
        _player = player
        _clip = clip
    End Sub

    ''' <summary>
    ''' Every call goes to the player's "IPlayerCore" service by member name. Property accessors are
    ''' called as get_ or set_ members, such as "get_State".
    ''' </summary>
    Private Function CallCore(ByVal member As String, ByVal ParamArray args As Object()) As Object
        Return _player.CallService("IPlayerCore", member, args)
    End Function

    ''' <summary>
    ''' Calls a member of the settings object IPlayerCore's getter gives (get_SubtitleSettings,
    ''' get_AdvancedSettings), on the window's thread as the GUI does.
    ''' </summary>
    Private Function CallSettings(ByVal getter As String, ByVal member As String, ByVal ParamArray args As Object()) As Object
        ' Both the getter and the call on the settings object it returns run inside one OnUi
        ' lambda, so the script object is used only on the window's thread.
        Return _player.OnUi(Function() CType(CallCore(getter), ScriptObject).Invoke(member, args))
    End Function

    Private Function State() As PlayerState
        ' The state comes back as a plain value; CInt and then the cast turn it into the enum.
        Return CType(CInt(CallCore("get_State")), PlayerState)
    End Function

    Private Function PlayPosition() As Double
        Return CDbl(CallCore("get_Position"))
    End Function

    ''' <summary>
    ''' The engine process the player core drives now.
    ''' </summary>
    Private Function Engine() As Object
        Dim core = _player.Controller.GetPlayerCore()
        ' Reads the non-public instance property "_mplayerProcess" by reflection. The result is
        ' typed Object, so Process and QueryProperty are bound at run time.
        Return core.GetType().GetProperty("_mplayerProcess", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(core)
    End Function

    Private Function EngineProperty(ByVal name As String) As String
        Return CStr(Engine().QueryProperty(name))
    End Function

    ''' <summary>
    ''' The engine's process id and arguments, or Nothing while there is none.
    ''' </summary>
    Private Function EngineProcess() As String
        Dim current = Engine()
        ' Returns Nothing when there is no engine object or it has no process yet, for example
        ' while the engine restarts.
        If current Is Nothing OrElse current.Process Is Nothing Then Return Nothing
        Dim process = CType(current.Process, Process)
        ' The process id is included, so a restarted engine with the same arguments still gives a
        ' different string. The arguments are included so tests can look for options in them.
        Return process.Id & " " & process.StartInfo.Arguments
    End Function

    Private Sub Play()
        CallCore("PlayUrl", _clip.Url)
        ' Waiting for a position past 0.5 s, not only the Playing state, makes sure the engine
        ' really plays before the test goes on.
        Player.WaitFor(Function() State() = PlayerState.Playing AndAlso PlayPosition() > 0.5, "playing")
    End Sub

    Private Sub StopPlaying()
        CallCore("Stop")
        Player.WaitFor(Function() State() = PlayerState.Stopped, "stopped")
    End Sub

    ''' <summary>
    ''' Waits for a new engine playing past the given position.
    ''' </summary>
    Private Sub WaitForNewEngine(ByVal oldEngine As String, ByVal position As Double)
        ' The string differs when the process id or the arguments differ. The second wait then
        ' requires the position to pass the one before the restart, so playback went on from
        ' there.
        Player.WaitFor(Function() State() = PlayerState.Playing AndAlso EngineProcess() IsNot Nothing AndAlso EngineProcess() <> oldEngine, "the new engine")
        Player.WaitFor(Function() PlayPosition() > position, "the new engine to play on")
    End Sub

    <Fact>
    Public Sub GuiControlsPlaybackAndHearsItsStatus()
        Dim sink As New RecordingEventSink()
        ' The GUI's script objects live on the window's thread, and the sink is handed over there.
        ' Mono's WindowsFormsSynchronizationContext posts to the process's first UI thread, in a
        ' test run another test's, so the window's own context stands in for it meanwhile.
        _player.OnUi(Function()
                         ' The thread's current context is saved and put back in Finally, so the
                         ' window's thread keeps its own context after SetEventSink.
                         Dim previous = SynchronizationContext.Current
                         SynchronizationContext.SetSynchronizationContext(New WindowContext(_player.Window))
                         Try
                             Return CallCore("SetEventSink", sink)
                         Finally
                             SynchronizationContext.SetSynchronizationContext(previous)
                         End Try
                     End Function)
        Play()
        ' Waits for at least two distinct positions, so the first and last reported values can be
        ' compared.
        Player.WaitFor(Function() _player.OnUi(Function() sink.Positions.Distinct().Count()) >= 2, "the play status")
        Dim reported = _player.OnUi(Function() sink.Positions.ToArray())
        Assert.True(reported.Last() > reported.First(), "The reported position does not advance")
        Player.WaitFor(Function() _player.OnUi(Function() sink.AudioTracks) IsNot Nothing, "the track info")
        ' Splitting on the "TrackId" key gives one more piece than there are tracks. For example,
        ' two tracks give 3 pieces, so 3 - 1 = 2.
        Assert.Equal(2, _player.OnUi(Function() sink.AudioTracks).Split({"""TrackId"""}, StringSplitOptions.None).Length - 1)
        ' The title's "=" and quotes reach the GUI whole, in valid JSON.
        Assert.Equal("a=b ""c""", Newtonsoft.Json.Linq.JArray.Parse(_player.OnUi(Function() sink.AudioTracks))(1)("Name").ToString())

        CallCore("Pause")
        Player.WaitFor(Function() State() = PlayerState.Paused, "paused")
        CallCore("TogglePlayPause")
        Player.WaitFor(Function() State() = PlayerState.Playing, "playing again")

        CallCore("set_Position", 8.0R)
        ' The seek target is 8 s. The wait requires playing past 8.2, and the range up to 12
        ' leaves time for the waits.
        Player.WaitFor(Function() State() = PlayerState.Playing AndAlso PlayPosition() > 8.2, "playing after the seek")
        Assert.InRange(PlayPosition(), 8.0, 12.0)

        CallCore("set_Volume", 40.0R)
        ' The engine reports the volume as text; it is parsed and must be within 1 of 40.
        Player.WaitFor(Function() Math.Abs(Double.Parse(EngineProperty("volume")) - 40) < 1, "the volume")
        CallCore("set_IsMuted", True)
        Player.WaitFor(Function() EngineProperty("mute") = "yes", "mute")
        CallCore("ToggleMute")
        Player.WaitFor(Function() EngineProperty("mute") = "no", "unmute")
        ' The volume is set back to 100 without waiting for the engine to apply it.
        CallCore("set_Volume", 100.0R)

        ' Numeric arguments are passed as Double. Id 1 is the second audio track, as the wait
        ' message says.
        CallCore("set_CurrentAudioTrackId", 1.0R)
        Player.WaitFor(Function() CInt(CallCore("get_CurrentAudioTrackId")) = 1, "the second audio track")

        CallCore("set_Brightness", 30.0R)
        ' The brightness is read back straight away, with no wait.
        Assert.Equal(30, CInt(CallCore("get_Brightness")))

        Dim shot = Path.Combine(_clip.Folder, "shot.png")
        CallCore("TakeScreenshot", shot)
        Player.WaitFor(Function() File.Exists(shot), "the screenshot")
        Using picture = Image.FromFile(shot)
            ' The picture as shown: the clip in the engine's square frame (-vf expand), with the
            ' subtitles' band below it.
            Assert.Equal(New Size(160, 160), picture.Size)
        End Using

        Dim position = PlayPosition()
        Dim oldEngine = EngineProcess()
        Try
            ' Rotation starts a new engine. Its arguments must carry rotate=1, and it must play on
            ' within 4 s after the old position. Finally sets the mode back even when an assertion
            ' fails.
            CallCore("set_RotateFlipMode", RotateFlipMode.RotateClockwise90)
            WaitForNewEngine(oldEngine, position)
            Assert.Contains("rotate=1", EngineProcess())
            Assert.InRange(PlayPosition(), position, position + 4)
        Finally
            CallCore("set_RotateFlipMode", RotateFlipMode.Normal)
        End Try

        StopPlaying()
        ' Each change in order (others may come between): open, pause, resume, seek, the new engine, stop.
        Dim expected As New Queue(Of PlayerState)({PlayerState.Opening, PlayerState.Playing, PlayerState.Paused, PlayerState.Playing, PlayerState.Buffering, PlayerState.Playing,
                                                   PlayerState.Opening, PlayerState.Playing, PlayerState.Stopped})
        ' The sink receives states on the window's thread after the core changes them, so the test
        ' waits until the last recorded state is Stopped.
        Player.WaitFor(Function() _player.OnUi(Function() sink.States.LastOrDefault()) = PlayerState.Stopped, "the stop")
        Dim received = _player.OnUi(Function() sink.States.ToArray())
        ' The received states are matched as a subsequence: a state dequeues the expected head
        ' only when it equals it, so extra states in between are ignored. For example, Opening,
        ' Buffering, Playing still matches Opening, Playing.
        For Each s In received
            If expected.Count > 0 AndAlso s = expected.Peek() Then expected.Dequeue()
        Next
        ' On failure, the message lists the received states as integers.
        Assert.True(expected.Count = 0, "The sink received the states " & String.Join(" ", received.Select(Function(s) CInt(s))))
    End Sub

    <Fact>
    Public Sub SubtitleSettingsAppliedFromTheGuiAreSavedAndReset()
        ' The settings are saved to this file in the profile directory, and its text is checked
        ' with regular expressions.
        Dim configFile = Path.Combine(ConfigurationManager.ProfileDirectory, "i264player.config")
        Play()
        Try
            ' Size 3 shows in the engine as sub_scale 0.6, and the default size 5 shows as 1,
            ' which fits size divided by 5.
            CallSettings("get_SubtitleSettings", "set_Size", 3.0R)
            CallSettings("get_SubtitleSettings", "set_Position", 50.0R)
            Player.WaitFor(Function() Math.Abs(Double.Parse(EngineProperty("sub_scale")) - 0.6) < 0.01, "the subtitle scale")
            CallSettings("get_SubtitleSettings", "ApplySettings")
            ' The pattern needs position 50 and then size 3 with no "}" between them, so both sit
            ' in one JSON object in that key order, written as "key": value.
            Assert.Matches("""position"": 50,[^}]*""size"": 3", File.ReadAllText(configFile))

            ' The next engine starts with them.
            Dim oldEngine = EngineProcess()
            ' RestartProcess starts a new engine, whose arguments must carry the saved position
            ' and scale.
            CallCore("RestartProcess")
            WaitForNewEngine(oldEngine, 0)
            Assert.Contains("-subpos 50", EngineProcess())
            Assert.Contains("-ass-font-scale 0.6", EngineProcess())

            ' ResetToDefault and then ApplySettings must give size 5 and position 90 in the file,
            ' and an engine scale of 1.
            CallSettings("get_SubtitleSettings", "ResetToDefault")
            CallSettings("get_SubtitleSettings", "ApplySettings")
            Assert.Equal(5.0, CDbl(CallSettings("get_SubtitleSettings", "get_Size")))
            Assert.Matches("""position"": 90,[^}]*""size"": 5", File.ReadAllText(configFile))
            Player.WaitFor(Function() Math.Abs(Double.Parse(EngineProperty("sub_scale")) - 1) < 0.01, "the default subtitle scale")
        Finally
            ' The defaults are applied again here, so later tests in the "Player" collection start
            ' from them even if an assertion failed.
            CallSettings("get_SubtitleSettings", "ResetToDefault")
            CallSettings("get_SubtitleSettings", "ApplySettings")
            StopPlaying()
        End Try
    End Sub

    ''' <summary>
    ''' The video outputs the GUI offers are the product's (Windows) ones; the engine's stand-in
    ''' draws with X11's in their place.
    ''' </summary>
    <Fact>
    Public Sub VideoOutputChosenFromTheGuiListPlaysAtTheNextStart()
        ' The current device is kept so that Finally can set it back and save it.
        Dim device = CStr(CallSettings("get_AdvancedSettings", "get_VideoOutputDevice"))
        ' The list of devices is JSON text that must contain an entry whose Value is "directx".
        Assert.Contains("""Value"":""directx""", CStr(CallSettings("get_AdvancedSettings", "get_AvailableVideoOutputDevices")))
        Play()
        Try
            CallSettings("get_AdvancedSettings", "set_VideoOutputDevice", "directx")
            ' The setting is saved before the restart, and the new engine's arguments must then
            ' carry -vo directx.
            _player.CallService("ISettingManager", "Save")
            Dim position = PlayPosition()
            Dim oldEngine = EngineProcess()
            CallCore("RestartProcess")
            WaitForNewEngine(oldEngine, position)
            Assert.Contains("-vo directx", EngineProcess())
        Finally
            CallSettings("get_AdvancedSettings", "set_VideoOutputDevice", device)
            _player.CallService("ISettingManager", "Save")
            StopPlaying()
        End Try
    End Sub
End Class
