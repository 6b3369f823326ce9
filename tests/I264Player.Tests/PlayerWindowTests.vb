Imports System.Drawing
Imports System.Threading
Imports System.Windows.Forms
Imports ICSharpCode.SharpZipLib.Zip
Imports Microsoft.VisualBasic.ApplicationServices
Imports Xunit.Abstractions
Imports Xunit.Sdk
Imports TalvoMex.I264Player.Common.Configuration
Imports TalvoMex.I264Player.Controller
Imports TalvoMex.I264Player.PlayerFrontEnd
Imports TalvoMex.I264Player.Silverlight.Hosting

''' <summary>
''' The player's tests run alone: the player starts the service host, and a window manager runs
''' meanwhile, since maximising is its work under X.
''' </summary>
<CollectionDefinition("Player", DisableParallelization:=True)>
Public Class PlayerCollection
End Class

''' <summary>
''' The player made as its start makes it (DefaultController, DelayedInitialization, the main window
''' initialized with the controller), its window run on a thread of its own.
''' </summary>
Public Class Player
    Implements IDisposable

    Public Controller As DefaultController
    Public Window As SilverlightFrontEndWindow
    Public ReadOnly UiThread As Thread
    ''' <summary>
    ''' The window manager is started when the Player is constructed, before the UI thread, so the
    ''' window has something to act on its maximise requests. It runs directly, not through a shell,
    ''' and Dispose kills it if it is still running.
    ''' </summary>
    Private ReadOnly _windowManager As Process = Process.Start(New ProcessStartInfo("evilwm") With {.UseShellExecute = False})

    Public Sub New()
        ' This signals only that the controller and window exist and are initialized. It cannot be
        ' set after Application.Run, because Run does not return until the window closes.
        Dim created As New ManualResetEventSlim()
        UiThread = New Thread(
            Sub()
                ' The controller and window are created on the thread that will pump their
                ' messages. A control belongs to the thread that creates it, and Window.Invoke in
                ' OnUi marshals back to this thread.
                Controller = New DefaultController()
                Controller.DelayedInitialization()
                Window = New SilverlightFrontEndWindow()
                Window.Initialize(Controller)
                created.Set()
                Application.Run(Window)
            End Sub)
        ' Windows Forms needs a single-threaded apartment on its UI thread. The apartment must be
        ' set before Start.
        UiThread.SetApartmentState(ApartmentState.STA)
        UiThread.Start()
        ' If the thread throws before Set, the wait gives up after 60 s and the assertion fails
        ' instead of hanging. Controller and Window are assigned on the UI thread, and waiting
        ' here orders the reads of them after those writes.
        Assert.True(created.Wait(60000), "The window was not made.")
        ' A window that exists does not mean the plug-in has received its service provider yet.
        ' CallService unwraps Plugin.ServiceProvider, so every test depends on this wait.
        WaitFor(Function() Plugin.ServiceProvider IsNot Nothing, "the GUI's stand-in to be handed the provider")
    End Sub

    ''' <summary>
    ''' SpinWait.SpinUntil polls the condition on the calling thread until it returns True, or
    ''' returns False after 60000 ms. That is why conditions that read the window go through OnUi
    ''' themselves.
    ''' </summary>
    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal what As String)
        Assert.True(SpinWait.SpinUntil(condition, 60000), "Timed out waiting for " & what)
    End Sub

    Private ReadOnly Property Plugin() As SilverlightPlugin.SilverlightPlugin
        Get
            ' Single throws unless exactly one plug-in control is among the window's direct
            ' children.
            Return Window.Controls.OfType(Of SilverlightPlugin.SilverlightPlugin)().Single()
        End Get
    End Property

    ''' <summary>
    ''' Runs on the window's thread. The calls as the GUI's go there too: Mono's
    ''' WindowsFormsSynchronizationContext sends to the first UI thread of the process, which in
    ''' a test run is another test's, ended.
    ''' </summary>
    Public Function OnUi(Of T)(ByVal f As Func(Of T)) As T
        ' Window.Invoke blocks until f has run on the UI thread and returns its result as Object,
        ' which CType converts back to T. An exception thrown by f is raised to the caller.
        Return CType(Window.Invoke(f), T)
    End Function

    ''' <summary>
    ''' Calls a member of a service as the GUI does: the service taken by name from the provider
    ''' the plug-in's stand-in received, the member called by name through IDispatch.
    ''' </summary>
    Public Function CallService(ByVal name As String, ByVal member As String, ByVal ParamArray args As Object()) As Object
        ' Both the lookup and the member call run on the UI thread, where the GUI's own calls
        ' would run.
        Return OnUi(Function()
                        Dim provider As ScriptObject = Nothing
                        ScriptObject.TryUnwrapTypedObject(Plugin.ServiceProvider, provider)
                        ' There are two dispatch calls by name: GetService returns the service as
                        ' a script object, and then the member is invoked with args. Properties
                        ' are reached through accessor names such as "get_IsMaximized" or
                        ' "set_DownloadSpeedLimitKBPS", and numbers are passed as Double, e.g.
                        ' 640.0R.
                        Return CType(provider.Invoke("GetService", name), ScriptObject).Invoke(member, args)
                    End Function)
    End Function

    ''' <summary>
    ''' The video container's bounds in the window, or an empty rectangle while it is hidden.
    ''' </summary>
    Public Function VideoArea() As Rectangle
        ' Only the reference to the container is taken here. Reading Visible and Bounds is
        ' marshalled to the UI thread.
        Dim container = Window.PlayerCoreServices.ContainerWindow
        ' Rectangle.Empty has IsEmpty True, which the tests poll to see the container appear and
        ' hide.
        Return OnUi(Function() If(container.Visible, Window.RectangleToClient(container.Bounds), Rectangle.Empty))
    End Function

    ''' <summary>
    ''' These are Xlib entry points. XOpenDisplay with a null name connects to the display named by
    ''' the DISPLAY environment variable and returns zero on failure.
    ''' </summary>
    Private Declare Function XOpenDisplay Lib "libX11" (ByVal name As IntPtr) As IntPtr
    Private Declare Function XCloseDisplay Lib "libX11" (ByVal display As IntPtr) As Integer
    Private Declare Function XDefaultRootWindow Lib "libX11" (ByVal display As IntPtr) As IntPtr
    ''' <summary>
    ''' XTranslateCoordinates maps (x, y) in the source window to the target window's coordinates.
    ''' It also reports the mapped child of the target that contains the point, or zero if there is
    ''' none.
    ''' </summary>
    Private Declare Function XTranslateCoordinates Lib "libX11" (ByVal display As IntPtr, ByVal source As IntPtr, ByVal target As IntPtr, ByVal x As Integer, ByVal y As Integer, ByRef targetX As Integer, ByRef targetY As Integer, ByRef child As IntPtr) As Boolean

    ''' <summary>
    ''' Whether the video container is the window seen at its centre: the X server, on a
    ''' connection of the test's own, names the uppermost window there, level by level from the root.
    ''' </summary>
    Public Function VideoIsSeen() As Boolean
        Dim container = Window.PlayerCoreServices.ContainerWindow
        ' The comparison below treats this Handle as the container's X window id.
        Dim video = OnUi(Function() container.Handle)
        ' This is the centre in client coordinates, using integer division, e.g. a 160x120 client
        ' area gives (80, 60).
        Dim centre = OnUi(Function() New Point(container.ClientSize.Width \ 2, container.ClientSize.Height \ 2))
        ' A connection of the test's own, so these queries do not share the UI thread's
        ' connection.
        Dim display = XOpenDisplay(IntPtr.Zero)
        Try
            Dim root = XDefaultRootWindow(display)
            Dim x, y As Integer
            Dim child As IntPtr
            ' The video's centre is first translated to root coordinates in x and y. The child
            ' reported here is overwritten on the next line.
            XTranslateCoordinates(display, video, root, centre.X, centre.Y, x, y, child)
            child = root
            Do
                ' Each pass asks which child of the current window holds the root point (x, y).
                ' Passing 0 discards the translated coordinates, since only the child is needed to
                ' descend one level.
                XTranslateCoordinates(display, root, child, x, y, 0, 0, child)
                ' If another window covers the point, the descent goes into that window's subtree
                ' instead, never reaches video, and ends when the child is zero.
                If child = video Then Return True
            Loop Until child = IntPtr.Zero
            Return False
        Finally
            ' The display is closed on every path, including the early Return True.
            XCloseDisplay(display)
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' When ClosingTheWindowEndsThePlayer has already run, the UI thread has ended and no close
        ' is sent. Otherwise the window is closed the way the GUI would close it.
        If UiThread.IsAlive Then CallService("IApplicationWindow", "Close")
        ' The Join result is not checked; teardown goes on after at most 60 s.
        UiThread.Join(60000)
        Controller.Dispose()
        ' The player started a service host, and stopping it here leaves no host behind for later
        ' collections.
        ServiceHostFixture.StopHosts()
        If Not _windowManager.HasExited Then _windowManager.Kill()
    End Sub
End Class

''' <summary>
''' A script object of the GUI's that observes a host observable.
''' </summary>
Public Class GuiObserver
    Inherits DispatchObjectImplementerBase
    Implements IObserver(Of String)

    ''' <summary>
    ''' OnNext appends values in the order they arrive. The single test reads the list after its
    ''' OnUi call has returned.
    ''' </summary>
    Public ReadOnly Received As New List(Of String)

    Public Sub OnNext(ByVal value As String) Implements IObserver(Of String).OnNext
        Received.Add(value)
    End Sub

    ''' <summary>
    ''' Errors and completion are ignored; only the values are recorded.
    ''' </summary>
    Public Sub OnError(ByVal [error] As Exception) Implements IObserver(Of String).OnError
    End Sub

    Public Sub OnCompleted() Implements IObserver(Of String).OnCompleted
    End Sub
End Class

''' <summary>
''' Runs the closing of the player after the other tests of the class.
''' </summary>
Public Class CloseLastOrderer
    Implements ITestCaseOrderer

    ''' <summary>
    ''' OrderBy sorts False before True, so only the close test, whose key is True, moves to the
    ''' end. OrderBy is stable, so the other tests keep the order they were given.
    ''' </summary>
    Public Function OrderTestCases(Of TTestCase As ITestCase)(ByVal testCases As IEnumerable(Of TTestCase)) As IEnumerable(Of TTestCase) Implements ITestCaseOrderer.OrderTestCases
        Return testCases.OrderBy(Function(t) t.TestMethod.Method.Name = NameOf(PlayerTests.ClosingTheWindowEndsThePlayer))
    End Function
End Class

''' <summary>
''' The test acts as the GUI, through the provider the plug-in's stand-in received.
''' </summary>
<Collection("Player")>
<TestCaseOrderer("TalvoMex.I264Player.Tests.CloseLastOrderer", "I264Player.Tests")>
Public Class PlayerTests
    Implements IClassFixture(Of Player)

    ''' <summary>
    ''' One Player is shared by every test of the class through IClassFixture. That is why tests
    ''' undo what they change, for example by toggling twice or resetting and saving settings.
    ''' </summary>
    Private ReadOnly _player As Player

    Public Sub New(ByVal player As Player)
        _player = player
    End Sub

    <Fact>
    Public Sub StartsTheServiceHostAndAnswersTheGuiByName()
        Assert.NotEmpty(ServiceHostFixture.HostProcessIds())
        ' Property getters are reached by their accessor names. Each result comes back as a boxed
        ' Boolean, compared with False.
        Assert.Equal(False, _player.CallService("IPlayerCore", "get_IsInTrialMode"))
        Assert.Equal(False, _player.CallService("IApplicationWindow", "get_IsTopMost"))
        ' No result is checked; the call must complete without a dispatch error.
        _player.CallService("ISettingManager", "Save")
    End Sub

    <Fact>
    Public Sub WindowFollowsTheGui()
        ' Maximising is done by the window manager, so the test waits for it; the second toggle
        ' restores the window.
        _player.CallService("IApplicationWindow", "ToggleMaximized")
        Player.WaitFor(Function() CBool(_player.CallService("IApplicationWindow", "get_IsMaximized")), "the window to be maximised")
        _player.CallService("IApplicationWindow", "ToggleMaximized")
        Player.WaitFor(Function() Not CBool(_player.CallService("IApplicationWindow", "get_IsMaximized")), "the window to be restored")

        _player.CallService("IApplicationWindow", "ToggleTopMost")
        ' TopMost is read on the UI thread after each toggle, and the pair leaves the window as it
        ' started.
        Assert.True(_player.OnUi(Function() _player.Window.TopMost))
        _player.CallService("IApplicationWindow", "ToggleTopMost")
        Assert.False(_player.OnUi(Function() _player.Window.TopMost))

        ' The size arrives as Doubles, as the GUI sends numbers. The window's Size is polled
        ' because the window manager may apply the change later.
        _player.CallService("IApplicationWindow", "SetWindowSize", 640.0R, 360.0R)
        Player.WaitFor(Function() _player.OnUi(Function() _player.Window.Size) = New Size(640, 360), "the window's new size")

        ' Nothing is asserted. The cursor ends visible, so the shared player is left as found.
        _player.CallService("IApplicationWindow", "SetCursorVisible", False)
        _player.CallService("IApplicationWindow", "SetCursorVisible", True)
    End Sub

    ''' <summary>
    ''' While video plays the window is cut away over it, but for the regions the GUI adds, and the
    ''' video stays in sight when the window is maximised and restored.
    ''' </summary>
    <Fact>
    Public Sub RegionOverTheVideoStaysInTheWindow()
        ' A unique name in the temp folder, deleted in the Finally block.
        Dim clip = Path.Combine(Path.GetTempPath(), "i264player-region-" & Guid.NewGuid().ToString("N") & ".avi")
        ' ffmpeg generates a 10 s, 160x120, 25 fps test pattern encoded as MPEG-4, with the path
        ' quoted because it is passed as a single argument. The exit result is not checked; if no
        ' clip is made, the next wait times out.
        Using ffmpeg = Process.Start(New ProcessStartInfo("ffmpeg", "-v error -f lavfi -i testsrc=size=160x120:rate=25:duration=10 -c:v mpeg4 """ & clip & """") With {.UseShellExecute = False})
            ffmpeg.WaitForExit(60000)
        End Using
        Try
            _player.CallService("IPlayerCore", "PlayUrl", "i264-local:///" & clip)
            ' A position above 1 shows that playback has really advanced, not just opened.
            Player.WaitFor(Function() CDbl(_player.CallService("IPlayerCore", "get_Position")) > 1, "the clip to play")
            Player.WaitFor(Function() Not _player.VideoArea().IsEmpty, "the video container")
            Dim video = _player.VideoArea()
            ' Region.IsVisible tests a point in client coordinates against the window's region, on
            ' the UI thread.
            Dim inWindow = Function(p As Point) _player.OnUi(Function() _player.Window.Region.IsVisible(p))

            ' The region starts 20 px right of and below the video's top-left corner and is 40
            ' wide and 30 high. It therefore covers video.X+20 to video.X+60 across and video.Y+20
            ' to video.Y+50 down.
            _player.CallService("IApplicationWindow", "AddRegion", video.X + 20.0R, video.Y + 20.0R, 40.0R, 30.0R)

            ' (video.X+30, video.Y+30) lies inside that region, so the window must include it
            ' again.
            Player.WaitFor(Function() inWindow(New Point(video.X + 30, video.Y + 30)), "the region to be in the window")
            ' video.X+70 is past the region's right edge at video.X+60 but still over the video,
            ' so it stays cut away.
            Assert.False(inWindow(New Point(video.X + 70, video.Y + 30)))

            ' The first pass maximises and the second restores, leaving the window as found. After
            ' each change the video must be uppermost at its centre.
            For Each state In {"maximised", "restored"}
                _player.CallService("IApplicationWindow", "ToggleMaximized")
                Player.WaitFor(Function() CBool(_player.CallService("IApplicationWindow", "get_IsMaximized")) = (state = "maximised"), "the window to be " & state)
                Player.WaitFor(AddressOf _player.VideoIsSeen, "the video to be seen with the window " & state)
            Next
            ' Stopping the video must hide the container again, which VideoArea reports as empty.
            _player.CallService("IPlayerCore", "Stop")
            Player.WaitFor(Function() _player.VideoArea().IsEmpty, "the video container to hide")
        Finally
            File.Delete(clip)
        End Try
    End Sub

    <Fact>
    Public Sub FileExistsAnswersBothWays()
        ' The test assembly's own path is certain to exist.
        Dim existing = GetType(PlayerTests).Assembly.Location
        Assert.Equal(True, _player.CallService("ILocalFileSystemServices", "FileExists", existing))
        Assert.Equal(False, _player.CallService("ILocalFileSystemServices", "FileExists", existing & ".missing"))
    End Sub

    <Fact>
    Public Sub FileUrlAndFolderOpenWithTheDesktopsOpener()
        ' The space in the folder name checks that a path with a space still reaches the opener as
        ' one argument.
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "opener " & Guid.NewGuid().ToString("N"))).FullName
        Dim opened = Path.Combine(folder, "opened"), movie = Path.Combine(folder, "a movie.avi")
        ' The fake opener appends one line per call, in the form argument count, colon, first
        ' argument. A single-argument call for the folder therefore logs "1:" followed by the
        ' folder.
        File.WriteAllText(Path.Combine(folder, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$#:$1"" >> """ & opened & """" & vbLf)
        Process.Start("chmod", "+x """ & Path.Combine(folder, "xdg-open") & """").WaitForExit()
        Dim searchPath = Environment.GetEnvironmentVariable("PATH")
        ' The script's folder is put in front of PATH so the fake is found first. The launches
        ' happen in this process, so they see the change, and the Finally block restores it.
        Environment.SetEnvironmentVariable("PATH", folder & ":" & searchPath)
        Try
            _player.CallService("IMiscServices", "LaunchFileOrUrl", "http://127.0.0.1/?a b")
            _player.CallService("IMiscServices", "LaunchFileOrUrl", movie)
            _player.CallService("ILocalFileSystemServices", "OpenFileContainingFolder", movie)
            ' The opener runs as separate processes, so the test waits until all three lines are
            ' written.
            Player.WaitFor(Function() File.Exists(opened) AndAlso File.ReadAllLines(opened).Length = 3, "the opener to be started three times")
            ' The lines are sorted because the three processes may finish in any order. The folder
            ' sorts first, being a prefix of the movie's path, and the URL starts with h, so it
            ' sorts after both paths, which start with /.
            Assert.Equal({"1:" & folder, "1:" & movie, "1:http://127.0.0.1/?a b"}, File.ReadAllLines(opened).OrderBy(Function(line) line))
        Finally
            Environment.SetEnvironmentVariable("PATH", searchPath)
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub ReportedErrorIsZippedWithItsMessage()
        ' A unique message, so the report that contains it can only be this one.
        Dim message = "GUI failure " & Guid.NewGuid().ToString("N")

        _player.CallService("IErrorReporter", "ReportError", message)

        ' Older reports may be in the folder, so the newest by write time is taken. Last throws if
        ' there is none.
        Dim report = Directory.GetFiles(Path.Combine(ConfigurationManager.ProfileDirectory, "errorReports"), "*.zip").OrderBy(Function(f) File.GetLastWriteTimeUtc(f)).Last()
        Using zip As New ZipFile(report), reader As New StreamReader(zip.GetInputStream(zip.GetEntry("information.txt")))
            Assert.Contains(message, reader.ReadToEnd())
        End Using
        ' The report is deleted so runs do not accumulate reports.
        File.Delete(report)
    End Sub

    ''' <summary>
    ''' The player's start hands a second start's command line to the controller, on the window's
    ''' thread.
    ''' </summary>
    <Fact>
    Public Sub SecondStartsCommandLineReachesTheGui()
        ' The observer is a dispatch object, so it can be handed to the host the way the GUI hands
        ' over its script objects.
        Dim observer As New GuiObserver()
        ' Subscribing and raising the event happen in one call on the UI thread, so the value has
        ' arrived before Received is read. The True is returned only because OnUi needs a result.
        _player.OnUi(Function()
                         ' CallService's own Invoke is made from the UI thread here, and Invoke on
                         ' a control's own thread runs the delegate directly.
                         Dim observable = CType(_player.CallService("IMiscServices", "GetStartupNextInstanceObservable"), ScriptObject)
                         observable.Invoke("Subscribe", observer)
                         _player.Controller.OnStartupNextInstance(New StartupNextInstanceEventArgs(New ObjectModel.ReadOnlyCollection(Of String)({"i264-local:///a.movie", "-showLatest"}), True))
                         Return True
                     End Function)

        ' The two arguments arrive as a single JSON array string.
        Assert.Equal({"[""i264-local:///a.movie"",""-showLatest""]"}, observer.Received)
    End Sub

    <Fact>
    Public Sub SavedSettingIsInTheConfigurationFile()
        Try
            _player.CallService("INetworkSettings", "set_DownloadSpeedLimitKBPS", 123.0R)
            _player.CallService("ISettingManager", "Save")

            ' The value set as 123.0R is written to the profile's configuration file under
            ' "maxDownloadKBPS" as 123.
            Assert.Contains("""maxDownloadKBPS"": 123", File.ReadAllText(Path.Combine(ConfigurationManager.ProfileDirectory, "i264player.config")))
        Finally
            ' The limit is reset to 0 and saved, so the shared configuration file does not keep
            ' the test value.
            _player.CallService("INetworkSettings", "set_DownloadSpeedLimitKBPS", 0.0R)
            _player.CallService("ISettingManager", "Save")
        End Try
    End Sub

    <Fact>
    Public Sub ClosingTheWindowEndsThePlayer()
        Dim storage = CType(_player.CallService("IPersistentStorageProvider", "GetStorage", "closing"), ScriptObject)
        ' Calls on a ScriptObject obtained outside CallService still have to run on the UI thread.
        _player.OnUi(Function() storage.Invoke("SetValue", "key", "written before closing"))
        _player.CallService("IApplicationWindow", "Close")

        ' Closing ends Application.Run, so the UI thread finishes; Dispose then sees it dead and
        ' sends no second Close.
        Assert.True(_player.UiThread.Join(60000), "The player did not end.")
        Assert.Equal(Common.PlayerState.Disposed, _player.Controller.GetPlayerCore().State)
        ' A new provider reads the storage afresh, so the value must have been stored by the time
        ' the player ended.
        Using reader As New PersistentStorageProvider()
            Assert.Equal("written before closing", reader.GetStorage("closing").GetValue("key"))
        End Using
    End Sub
End Class

''' <summary>
''' The player run as `mono bin/I264Player.exe`.
''' </summary>
<Collection("Player")>
Public Class PlayerProgramTests

    Private Shared Function StartPlayer(ByVal arguments As String) As Process
        Return StartMono("I264Player.exe", arguments, False)
    End Function

    <Fact>
    Public Sub StartsTheServiceHostAndASecondStartHandsOverItsCommandLine()
        Dim log = Path.Combine(ConfigurationManager.ProfileDirectory, "log", "log_I264Player.csv")
        ' Returns an empty string until the log exists, so the condition stays false instead of
        ' throwing.
        Dim logged = Function() If(File.Exists(log), File.ReadAllText(log), "")
        Dim marker = "i264-local:///" & Guid.NewGuid().ToString("N") & ".movie"
        ' Stopping any leftover host first means that a host found afterwards was started by the
        ' first start.
        ServiceHostFixture.StopHosts()
        Using first = StartPlayer("")
            Try
                Player.WaitFor(Function() ServiceHostFixture.HostProcessIds().Count > 0, "the service host")

                ' The second start is expected to hand over the marker and flags and then leave on
                ' its own with exit code 0.
                Using second = StartPlayer(marker & " -showLatest")
                    Assert.True(second.WaitForExit(60000), "The second start did not leave.")
                    Assert.Equal(0, second.ExitCode)
                End Using

                ' The first start logs the command line it receives, joined with spaces, which is
                ' how the handover is observed.
                Player.WaitFor(Function() logged().Contains("Next instance started with: " & marker & " -showLatest"), "the first to take the command line")
                Assert.False(first.HasExited)
            Finally
                ' The first start is killed rather than closed, and any host it left running is
                ' stopped.
                first.Kill()
                ServiceHostFixture.StopHosts()
            End Try
        End Using
    End Sub
End Class
