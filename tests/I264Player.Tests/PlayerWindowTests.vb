Imports System.Drawing
Imports System.Threading
Imports System.Windows.Forms
Imports ICSharpCode.SharpZipLib.Zip
Imports Xunit.Abstractions
Imports Xunit.Sdk
Imports TalvoMex.I264Player.Common.Configuration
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
''' The player started as `mono I264Player.exe` starts it, in an application domain of this process
''' (its entry assembly is the player's), on a thread of its own.
''' </summary>
Public Class Player
    Implements IDisposable

    Public ReadOnly Thread As Thread
    Public ReadOnly Gui As GuiProbe
    Private ReadOnly _domain As AppDomain
    Private ReadOnly _windowManager As Process = Process.Start(New ProcessStartInfo("evilwm") With {.UseShellExecute = False})

    Public Sub New()
        Dim bin = AppDomain.CurrentDomain.BaseDirectory
        Dim domain = AppDomain.CreateDomain("player", Nothing, New AppDomainSetup With {.ApplicationBase = bin, .ConfigurationFile = Path.Combine(bin, "I264Player.exe.config")})
        _domain = domain
        Thread = New Thread(Sub() domain.ExecuteAssembly(Path.Combine(bin, "I264Player.exe")))
        Thread.SetApartmentState(ApartmentState.STA)
        Thread.Start()
        Gui = CType(domain.CreateInstanceAndUnwrap(GetType(GuiProbe).Assembly.FullName, GetType(GuiProbe).FullName), GuiProbe)
        WaitFor(AddressOf Gui.HasProvider, "the GUI's stand-in to be handed the provider")
    End Sub

    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal what As String)
        Assert.True(SpinWait.SpinUntil(condition, 60000), "Timed out waiting for " & what)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Thread.IsAlive Then Gui.CallService("IApplicationWindow", "Close")
        Thread.Join(60000)
        AppDomain.Unload(_domain)
        ServiceHostFixture.StopHosts()
        If Not _windowManager.HasExited Then _windowManager.Kill()
    End Sub
End Class

''' <summary>
''' Works in the player's domain as the GUI does: it takes the services from the provider the
''' plug-in's stand-in received and calls their members by name through IDispatch. What it reads
''' of the window it reads on the window's thread.
''' </summary>
Public Class GuiProbe
    Inherits MarshalByRefObject

    Private ReadOnly _nextInstances As New GuiObserver()

    Private ReadOnly Property Window() As SilverlightFrontEndWindow
        Get
            Return Application.OpenForms.OfType(Of SilverlightFrontEndWindow)().FirstOrDefault()
        End Get
    End Property

    Private ReadOnly Property Plugin() As SilverlightPlugin.SilverlightPlugin
        Get
            Return Window.Controls.OfType(Of SilverlightPlugin.SilverlightPlugin)().Single()
        End Get
    End Property

    Public Function HasProvider() As Boolean
        Return Window IsNot Nothing AndAlso Plugin.ServiceProvider IsNot Nothing
    End Function

    Private Function Service(ByVal name As String) As ScriptObject
        Dim provider As ScriptObject = Nothing
        ScriptObject.TryUnwrapTypedObject(Plugin.ServiceProvider, provider)
        Return CType(provider.Invoke("GetService", name), ScriptObject)
    End Function

    Public Function CallService(ByVal name As String, ByVal member As String, ByVal ParamArray args As Object()) As Object
        Return Service(name).Invoke(member, args)
    End Function

    Public Sub SubscribeToNextInstances()
        CType(Service("IMiscServices").Invoke("GetStartupNextInstanceObservable"), ScriptObject).Invoke("Subscribe", _nextInstances)
    End Sub

    Public Function NextInstances() As String()
        Return _nextInstances.Received.ToArray()
    End Function

    Private Function OnWindow(Of T)(ByVal read As Func(Of SilverlightFrontEndWindow, T)) As T
        Return CType(Window.Invoke(read, Window), T)
    End Function

    Public Function IsTopMost() As Boolean
        Return OnWindow(Function(w) w.TopMost)
    End Function

    Public Function Size() As Size
        Return OnWindow(Function(w) w.Size)
    End Function

    ''' <summary>
    ''' The video container's bounds in the window, or an empty rectangle while it is hidden.
    ''' </summary>
    Public Function VideoArea() As Rectangle
        Return OnWindow(Function(w) If(w.PlayerCoreServices.ContainerWindow.Visible, w.RectangleToClient(w.PlayerCoreServices.ContainerWindow.Bounds), Rectangle.Empty))
    End Function

    Public Function IsInWindow(ByVal point As Point) As Boolean
        Return OnWindow(Function(w) w.Region.IsVisible(point))
    End Function
End Class

''' <summary>
''' A script object of the GUI's that observes a host observable.
''' </summary>
Public Class GuiObserver
    Inherits DispatchObjectImplementerBase
    Implements IObserver(Of String)

    Public ReadOnly Received As New List(Of String)

    Public Sub OnNext(ByVal value As String) Implements IObserver(Of String).OnNext
        Received.Add(value)
    End Sub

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

    Public Function OrderTestCases(Of TTestCase As ITestCase)(ByVal testCases As IEnumerable(Of TTestCase)) As IEnumerable(Of TTestCase) Implements ITestCaseOrderer.OrderTestCases
        Return testCases.OrderBy(Function(t) t.TestMethod.Method.Name = NameOf(PlayerTests.ClosingTheWindowEndsThePlayer))
    End Function
End Class

<Collection("Player")>
<TestCaseOrderer("TalvoMex.I264Player.Tests.CloseLastOrderer", "I264Player.Tests")>
Public Class PlayerTests
    Implements IClassFixture(Of Player)

    Private ReadOnly _player As Player
    Private ReadOnly _gui As GuiProbe

    Public Sub New(ByVal player As Player)
        _player = player
        _gui = player.Gui
    End Sub

    <Fact>
    Public Sub StartsTheServiceHostAndAnswersTheGuiByName()
        Assert.NotEmpty(ServiceHostFixture.HostProcessIds())
        Assert.Equal(False, _gui.CallService("IPlayerCore", "get_IsInTrialMode"))
        Assert.Equal(False, _gui.CallService("IApplicationWindow", "get_IsTopMost"))
        _gui.CallService("ISettingManager", "Save")
    End Sub

    <Fact>
    Public Sub WindowFollowsTheGui()
        _gui.CallService("IApplicationWindow", "ToggleMaximized")
        Player.WaitFor(Function() CBool(_gui.CallService("IApplicationWindow", "get_IsMaximized")), "the window to be maximised")
        _gui.CallService("IApplicationWindow", "ToggleMaximized")
        Player.WaitFor(Function() Not CBool(_gui.CallService("IApplicationWindow", "get_IsMaximized")), "the window to be restored")

        _gui.CallService("IApplicationWindow", "ToggleTopMost")
        Assert.True(_gui.IsTopMost())
        _gui.CallService("IApplicationWindow", "ToggleTopMost")
        Assert.False(_gui.IsTopMost())

        _gui.CallService("IApplicationWindow", "SetWindowSize", 640.0R, 360.0R)
        Player.WaitFor(Function() _gui.Size() = New Size(640, 360), "the window's new size")

        _gui.CallService("IApplicationWindow", "SetCursorVisible", False)
        _gui.CallService("IApplicationWindow", "SetCursorVisible", True)
    End Sub

    ''' <summary>
    ''' While video plays the window is cut away over it, but for the regions the GUI adds.
    ''' </summary>
    <Fact>
    Public Sub RegionOverTheVideoStaysInTheWindow()
        Dim clip = Path.Combine(Path.GetTempPath(), "i264player-region-" & Guid.NewGuid().ToString("N") & ".avi")
        Using ffmpeg = Process.Start(New ProcessStartInfo("ffmpeg", "-v error -f lavfi -i testsrc=size=160x120:rate=25:duration=3 -c:v mpeg4 """ & clip & """") With {.UseShellExecute = False})
            ffmpeg.WaitForExit(60000)
        End Using
        Try
            _gui.CallService("IPlayerCore", "PlayUrl", "i264-local:///" & clip)
            Player.WaitFor(Function() Not _gui.VideoArea().IsEmpty, "the video container")
            Dim video = _gui.VideoArea()

            _gui.CallService("IApplicationWindow", "AddRegion", video.X + 20.0R, video.Y + 20.0R, 40.0R, 30.0R)

            Player.WaitFor(Function() _gui.IsInWindow(New Point(video.X + 30, video.Y + 30)), "the region to be in the window")
            Assert.False(_gui.IsInWindow(New Point(video.X + 70, video.Y + 30)))
            _gui.CallService("IPlayerCore", "Stop")
            Player.WaitFor(Function() _gui.VideoArea().IsEmpty, "the video container to hide")
        Finally
            File.Delete(clip)
        End Try
    End Sub

    <Fact>
    Public Sub FileExistsAnswersBothWays()
        Dim existing = GetType(PlayerTests).Assembly.Location
        Assert.Equal(True, _gui.CallService("ILocalFileSystemServices", "FileExists", existing))
        Assert.Equal(False, _gui.CallService("ILocalFileSystemServices", "FileExists", existing & ".missing"))
    End Sub

    <Fact>
    Public Sub ReportedErrorIsZippedWithItsMessage()
        Dim message = "GUI failure " & Guid.NewGuid().ToString("N")

        _gui.CallService("IErrorReporter", "ReportError", message)

        Dim report = Directory.GetFiles(Path.Combine(ConfigurationManager.ProfileDirectory, "errorReports"), "*.zip").OrderBy(Function(f) File.GetLastWriteTimeUtc(f)).Last()
        Using zip As New ZipFile(report), reader As New StreamReader(zip.GetInputStream(zip.GetEntry("information.txt")))
            Assert.Contains(message, reader.ReadToEnd())
        End Using
        File.Delete(report)
    End Sub

    <Fact>
    Public Sub SecondStartHandsItsCommandLineToTheGui()
        _gui.SubscribeToNextInstances()

        Using second = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "I264Player.exe") & """ i264-local:///a.movie -showLatest") With {.UseShellExecute = False})
            Assert.True(second.WaitForExit(60000), "The second start did not leave.")
            Assert.Equal(0, second.ExitCode)
        End Using

        Player.WaitFor(Function() _gui.NextInstances().Length > 0, "the command line")
        Assert.Equal({"[""i264-local:///a.movie"",""-showLatest""]"}, _gui.NextInstances())
    End Sub

    <Fact>
    Public Sub SavedSettingIsInTheConfigurationFile()
        Try
            _gui.CallService("INetworkSettings", "set_DownloadSpeedLimitKBPS", 123.0R)
            _gui.CallService("ISettingManager", "Save")

            Assert.Contains("""maxDownloadKBPS"": 123", File.ReadAllText(Path.Combine(ConfigurationManager.ProfileDirectory, "i264player.config")))
        Finally
            _gui.CallService("INetworkSettings", "set_DownloadSpeedLimitKBPS", 0.0R)
            _gui.CallService("ISettingManager", "Save")
        End Try
    End Sub

    <Fact>
    Public Sub ClosingTheWindowEndsThePlayer()
        _gui.CallService("IApplicationWindow", "Close")

        Assert.True(_player.Thread.Join(60000), "The player did not end.")
    End Sub
End Class
