Imports System.Collections.Concurrent
Imports System.Net
Imports System.Reflection
Imports System.Threading
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Configuration
Imports TalvoMex.I264Player.Common.Interfaces.Components
Imports TalvoMex.I264Player.Controller
Imports TalvoMex.I264Player.PlayerFrontEnd
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host

''' <summary>
''' Observes a host observable as the GUI does: it keeps what arrives.
''' </summary>
Public Class ValueObserver(Of T)
    Implements IObserver(Of T)

    ''' <summary>
    ''' Values and errors share one queue of Object, so Take sees them in the order they arrived.
    ''' </summary>
    Private ReadOnly _received As New BlockingCollection(Of Object)

    Public Sub OnNext(ByVal value As T) Implements IObserver(Of T).OnNext
        ' A Nothing value is stored as the string "(nothing)", so every OnNext yields a non-null
        ' item that Take can tell apart from a timeout.
        _received.Add(If(CObj(value), "(nothing)"))
    End Sub

    Public Sub OnError(ByVal [error] As Exception) Implements IObserver(Of T).OnError
        ' A queued error makes Take fail on the test thread rather than on the thread that
        ' reported it.
        _received.Add([error])
    End Sub

    ''' <summary>
    ''' Completion is not recorded; Take waits only for OnNext or OnError.
    ''' </summary>
    Public Sub OnCompleted() Implements IObserver(Of T).OnCompleted
    End Sub

    Public Function Take() As Object
        Dim value As Object = Nothing
        Assert.True(_received.TryTake(value, 30000), "Nothing was observed.")
        Assert.IsNotType(Of Exception)(value)
        Return value
    End Function
End Class

''' <summary>
''' Downloads, saving the playing movie and playing it back, with the controller as the player makes
''' it; the download as the GUI asks the front end's download manager for it. Also the GUI's
''' persistent storage.
''' </summary>
<Collection("ServiceHost")>
Public Class DownloadTests
    Implements IClassFixture(Of ControllerFixture)

    Private ReadOnly _fixture As ControllerFixture
    Private ReadOnly _controller As DefaultController

    Public Sub New(ByVal fixture As ControllerFixture)
        _fixture = fixture
        _controller = fixture.Controller
        ServiceHostFixture.RunHost()
    End Sub

    Private Sub WaitForState(ByVal state As PlayerState, ByVal what As String)
        ' SpinUntil polls the core's state for up to 30 s.
        Assert.True(SpinWait.SpinUntil(Function() _controller.GetPlayerCore().State = state, 30000), "Timed out waiting for " & what)
    End Sub

    ''' <summary>
    ''' Downloads url as the GUI does: a task from the download manager, checked first, then its
    ''' completion, then SaveAsAsync to target.
    ''' </summary>
    Private Sub DownloadAndSave(ByVal url As String, ByVal target As String, Optional ByVal check As Action(Of IDownloadTaskInterop) = Nothing)
        Dim created As New ValueObserver(Of IDownloadTaskInterop)()
        Call New DownloadManager(_controller).CreateTaskAsync(url, created)
        ' The task reported by CreateTaskAsync is disposed once the save has been observed.
        Using task = CType(created.Take(), IDownloadTaskInterop)
            If check IsNot Nothing Then check(task)
            Dim completed As New ValueObserver(Of Object)()
            Dim saved As New ValueObserver(Of Object)()

            ' The completion subscription is disposed after the first notification. The save is
            ' asked for only after completion.
            Using task.GetDownloadCompleted().Subscribe(completed)
                completed.Take()
            End Using
            task.SaveAsAsync(target).Subscribe(saved)
            saved.Take()
        End Using
    End Sub

    <Fact>
    Public Sub DownloadOfALocalMovieCompletesAndIsSavedAsTheSameFile()
        Dim target = Path.Combine(_fixture.Folder, "downloaded.avi")
        DownloadAndSave("i264-local:///" & _fixture.Clip, target,
                        Sub(task)
                            ' A local file is complete at once: at creation time the task already
                            ' shows full progress and the file's length as its size.
                            Assert.Equal(1.0R, task.Progress)
                            Assert.Equal(New FileInfo(_fixture.Clip).Length, task.Size)
                        End Sub)

        Assert.Equal(File.ReadAllBytes(_fixture.Clip), File.ReadAllBytes(target))
    End Sub

    <Fact>
    Public Sub SavedPlayingMovieIsEncryptedAndPlaysBackTheSameBytes()
        Dim saved = Path.Combine(_fixture.Folder, "saved" & _controller.LocalMovieExtension)
        Dim clip = File.ReadAllBytes(_fixture.Clip)
        _controller.PlayUrl("i264-local:///" & _fixture.Clip)
        WaitForState(PlayerState.Playing, "the clip to play")

        Dim completed As New ManualResetEventSlim()
        ' The flag is cleared before saving. The registry checks below expect the I264Movie
        ' association and the entry assembly's command line afterwards.
        ConfigurationManager.GetConfiguration(Of DefaultControllerConfiguration)().LocalFileAssociationCreated = False
        Dim saver = _controller.SavePlayingItem(saved)
        AddHandler saver.OperationComplete, Sub() completed.Set()
        Assert.True(completed.Wait(30000), "The save did not complete.")
        Assert.Equal(1.0R, saver.Progress)
        Dim written = File.ReadAllBytes(saved)
        ' The saved file must be larger than the clip.
        Assert.True(written.Length > clip.Length)
        Dim latin1 = Text.Encoding.GetEncoding(28591)
        ' Latin-1 maps each byte to exactly one character, so a byte search becomes a string
        ' search. The clip's first 4096 bytes must not appear anywhere in the saved file.
        Assert.DoesNotContain(latin1.GetString(clip, 0, 4096), latin1.GetString(written))
        Assert.Equal("I264Movie", Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\" & _controller.LocalMovieExtension, String.Empty, Nothing))
        Assert.Contains(Assembly.GetEntryAssembly().Location, CStr(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\I264Movie\Shell\Open\Command", String.Empty, Nothing)))

        _controller.Stop()
        WaitForState(PlayerState.Stopped, "the clip to stop")
        _controller.PlayUrl("i264-local:///" & saved)
        WaitForState(PlayerState.Playing, "the saved movie to play")
        ' The media host is read from the controller's private _host field. Its URL must serve the
        ' original clip bytes from the saved file.
        Dim host = CType(GetType(DefaultController).GetField("_host", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(_controller), IMediaHost)
        Using web As New WebClient()
            Assert.Equal(clip, web.DownloadData(host.Url))
        End Using
        _controller.Stop()
        WaitForState(PlayerState.Stopped, "the saved movie to stop")
    End Sub

    <Fact>
    Public Sub AServerMovieDownloadedAsALocalMovieIsEncryptedAndPlaysBackWithItsName()
        ' The server's catalogue points its "clip" at movie.avi in the fixture folder, so the clip
        ' is copied under that name.
        File.Copy(_fixture.Clip, Path.Combine(_fixture.Folder, "movie.avi"), True)
        Dim saved = Path.Combine(_fixture.Folder, "downloaded" & New DownloadManager(_controller).LocalMovieExtension)
        ' The server is started here, not among ContentServerTests, whose trial test needs a controller that has
        ' not played a local movie (that marks the advert as played).
        Using server As New ContentServerTests(_fixture)
            server.WriteCatalogue(server._version, server._version, 0, "")
            ' The download goes through the content server. Leaving the Using block kills the
            ' server.
            DownloadAndSave(server._url & "clip", saved)
        End Using
        Dim latin1 = Text.Encoding.GetEncoding(28591)
        Assert.DoesNotContain(latin1.GetString(File.ReadAllBytes(_fixture.Clip), 0, 4096), latin1.GetString(File.ReadAllBytes(saved)))

        _controller.PlayUrl("i264-local:///" & saved)
        WaitForState(PlayerState.Playing, "the downloaded movie to play")
        ' The display name is the catalogue's "Clip", not the saved file's name, so the name
        ' travels with the downloaded movie.
        Assert.Equal("Clip", _controller.PlayList(0).DisplayName)
        _controller.Stop()
        WaitForState(PlayerState.Stopped, "the downloaded movie to stop")
    End Sub

    <Fact>
    Public Sub PersistentStorageIsReadBackByANewProvider()
        ' The space and the slash make the storage name escape in the file name: "download
        ' tests/<id>" is stored as "download_20_tests_2F_<id>", which the file search below
        ' depends on.
        Dim name = "download tests/" & Guid.NewGuid().ToString("N")
        Dim provider As New PersistentStorageProvider()
        provider.GetStorage(name).SetValue("volume", "0.75")
        provider.GetStorage(name).SetValue("last url", "i264-local:///a movie")
        ' Disposing the provider writes the values. A new provider then has to read them from the
        ' file.
        provider.Dispose()

        Dim files = Directory.GetFiles(Path.Combine(ConfigurationManager.ProfileDirectory, "persistentStorage"), "download_20_tests_2F_*")
        Try
            ' The URL must not be readable in the stored file; Single also requires exactly one
            ' matching file.
            Assert.DoesNotContain("i264-local", File.ReadAllText(files.Single()))
            Using reader As New PersistentStorageProvider()
                Assert.Equal("0.75", reader.GetStorage(name).GetValue("volume"))
                Assert.Equal("i264-local:///a movie", reader.GetStorage(name).GetValueNoThrow("last url"))
            End Using
        Finally
            File.Delete(files.Single())
        End Try
    End Sub
End Class
