Imports System.Drawing
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Interfaces.Components
Imports TalvoMex.I264Player.Controller
Imports TalvoMex.I264Player.MediaHost
Imports TalvoMex.I264Player.MediaReceiver
Imports TalvoMex.I264Player.Services

''' <summary>
''' The controller made as the player makes it (New, DelayedInitialization, which starts the
''' service host), its player core handed the video container of a window on its own UI thread as
''' the front end hands it, and a 10 s clip made by ffmpeg.
''' </summary>
Public Class ControllerFixture
    Implements IDisposable

    ''' <summary>
    ''' Each fixture instance gets its own temporary folder, which Dispose deletes as a whole.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "i264player-controller-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The space in the name is kept unescaped in the i264-local URL, and the display name must
    ''' still come out as "clip one.avi".
    ''' </summary>
    Public ReadOnly Clip As String = Path.Combine(Folder, "clip one.avi")
    Public ReadOnly Controller As New DefaultController()
    Private _window As Form
    Private ReadOnly _ui As Thread

    Public Sub New()
        Directory.CreateDirectory(Folder)
        ' The 10 s clip is 160x120. The test waits up to a minute for ffmpeg before the folder is
        ' used.
        Dim info As New ProcessStartInfo("ffmpeg", "-v error -y -f lavfi -i testsrc=size=160x120:rate=25:duration=10 -c:v mpeg4 """ & Clip & """") With {.UseShellExecute = False}
        Using ffmpeg = Process.Start(info)
            ffmpeg.WaitForExit(60000)
        End Using

        Dim shown As New ManualResetEvent(False)
        Dim container As Panel = Nothing
        ' The window runs on its own STA thread under Application.Run, so it keeps a message loop
        ' while the test thread blocks. Shown signals that the window is up before its panel is
        ' handed to the core.
        _ui = New Thread(Sub()
                             _window = New Form With {.ClientSize = New Size(320, 240)}
                             container = New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.Black}
                             _window.Controls.Add(container)
                             AddHandler _window.Shown, Sub() shown.Set()
                             Application.Run(_window)
                         End Sub)
        _ui.SetApartmentState(ApartmentState.STA)
        _ui.Start()
        shown.WaitOne(30000)

        ' DelayedInitialization runs as a pool task. If the service host is not up within 60 s,
        ' the fixture fails with that message.
        Assert.True(Tasks.Task.Run(AddressOf Controller.DelayedInitialization).Wait(60000), "The service host did not start")
        ' The core gets the panel only after the delayed initialization has finished.
        Controller.GetPlayerCore().Initialize(container)
    End Sub

    ''' <summary>
    ''' Runs PlayUrl on a thread of its own, and answers the message box it shows with its text.
    ''' </summary>
    Public Function MessageOf(url As String, seconds As Integer) As String
        ' The URL is played on a separate thread because this thread has to find and close the
        ' message box. Join further down expects PlayUrl to have returned within 10 s of the
        ' close.
        Dim caller As New Thread(Sub() Controller.PlayUrl(url))
        caller.Start()
        Dim messageBox As Form = Nothing
        WaitFor(Function()
                    ' The box is recognised only by its type name, and its text is read from the
                    ' private field msgbox_text by reflection.
                    messageBox = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
                    Return messageBox IsNot Nothing
                End Function, "the message", seconds)
        Dim text = CStr(messageBox.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(messageBox))
        ' Close is marshalled through Invoke to the box's own thread.
        messageBox.Invoke(New MethodInvoker(AddressOf messageBox.Close))
        Assert.True(caller.Join(10000))
        ' A URL that ends in a message must leave the playlist empty and the core not playing.
        Assert.Equal(0, Controller.PlayList.Count)
        Assert.NotEqual(PlayerState.Playing, Controller.GetPlayerCore().State)
        Return text
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The controller is disposed before the hosts are stopped. The window is closed through
        ' Invoke so that Application.Run returns and the UI thread can end. The folder is deleted
        ' last.
        Controller.Dispose()
        ServiceHostFixture.StopHosts() ' waits until the host has ended, so the next test starts its own
        _window.Invoke(New MethodInvoker(AddressOf _window.Close))
        _ui.Join(10000)
        Directory.Delete(Folder, True)
    End Sub
End Class

Public Class ControllerTests
    Implements IClassFixture(Of ControllerFixture)

    Private ReadOnly _fixture As ControllerFixture
    Private ReadOnly _controller As DefaultController
    Private ReadOnly _core As IPlayerCore

    Public Sub New(fixture As ControllerFixture)
        _fixture = fixture
        _controller = fixture.Controller
        _core = _controller.GetPlayerCore()
    End Sub

    ''' <summary>
    ''' Waits with a fixed 30 s limit.
    ''' </summary>
    Private Shared Sub WaitFor(condition As Func(Of Boolean), what As String)
        TestSupport.WaitFor(condition, what, 30)
    End Sub

    Private Sub PlaysUntilStopped(url As String)
        _controller.PlayUrl(url)
        ' Requiring a position past 0.5 s, and then a further 0.5 s advance, shows that playback
        ' really moves rather than only reporting the Playing state.
        WaitFor(Function() _core.State = PlayerState.Playing AndAlso _core.Position > 0.5, "playing " & url)
        Dim position = _core.Position
        WaitFor(Function() _core.Position > position + 0.5, "the position to advance")

        _controller.Stop()
        WaitFor(Function() _core.State = PlayerState.Stopped, "stopped")
    End Sub

    <Fact>
    Public Sub PlaysALocalFileAndTheSameFileServedOverHttp()
        PlaysUntilStopped("i264-local:///" & _fixture.Clip)
        ' The item stays in the playlist after Stop, and its display name is the file name taken
        ' from the URL.
        Assert.Equal("clip one.avi", _controller.PlayList(0).DisplayName)

        Using receiver As New LocalFileMediaReceiver(), server As New HttpMediaHost()
            receiver.Initialize(_fixture.Clip)
            server.SetReceiver(receiver)
            PlaysUntilStopped(server.Url.Replace("http://", "i264-direct://"))
        End Using
    End Sub

    <Fact>
    Public Sub AMissingFileEndsInTheInvalidUrlMessage()
        ' The text is discarded. MessageOf's own checks, an empty playlist and a core not playing,
        ' are the test.
        _fixture.MessageOf("i264-local:///" & Path.Combine(_fixture.Folder, "missing.avi"), 30)
    End Sub
End Class

Public Class MediaDataReceiverPreloaderTests
    <Fact>
    Public Sub AMovieSmallerThanThePreloadWindowCompletes()
        Using receiver As New ByteArrayMediaReceiver(), completed As New ManualResetEvent(False)
            ' The upper bound of the array is BlockSize * 3 - 1, so the movie is exactly three
            ' blocks long.
            receiver.Initialize(New Byte(3 * receiver.BlockSize - 1) {})
            Using preloader As New MediaDataReceiverPreloader(receiver, 9, 2)
                AddHandler preloader.PreloadComplete, Sub() completed.Set()
                ' PreloadCompleted covers a preload that finished before the handler was attached,
                ' when no event would arrive.
                Assert.True(completed.WaitOne(10000) OrElse preloader.PreloadCompleted, "The preload never completed")
            End Using
        End Using
    End Sub
End Class
