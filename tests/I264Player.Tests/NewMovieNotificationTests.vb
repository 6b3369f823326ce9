Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports TalvoMex.I264Player.Common.Configuration
Imports TalvoMex.I264Player.NewMovieNotification
Imports TalvoMex.I264Player.Services

''' <summary>
''' The named xUnit collection runs these tests one at a time with the other tests in that
''' collection, which also save the shared configuration file.
''' </summary>
<Collection("Configuration file")>
Public Class NewMovieNotificationTests
    Implements IDisposable

    ''' <summary>
    ''' A unique folder per instance; Dispose deletes it with everything in it.
    ''' </summary>
    Private ReadOnly _movieFolder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    Private ReadOnly _movieName As String = "Movie " & Guid.NewGuid().ToString("N")
    ''' <summary>
    ''' 1577836800 is the Unix time in seconds of 2020-01-01 00:00 UTC, the same instant as
    ''' _movieTime, in the form the checker records.
    ''' </summary>
    Private ReadOnly _movieTime As New DateTime(2020, 1, 1, 0, 0, 0, DateTimeKind.Utc)
    Private ReadOnly _movieTimestamp As Long = 1577836800
    ''' <summary>
    ''' Every process started through StartMono is kept here, so Dispose kills it even when an
    ''' assertion fails first.
    ''' </summary>
    Private ReadOnly _started As New List(Of Process)
    ''' <summary>
    ''' Asked for each time: a reload of the configuration file, which follows each save a second
    ''' later, puts new objects in place of the old.
    ''' </summary>
    Private ReadOnly Property Config As NewMovieCheckerConfiguration
        Get
            Return ConfigurationManager.GetConfiguration(Of NewMovieCheckerConfiguration)()
        End Get
    End Property
    ''' <summary>
    ''' VB runs field initialisers before the constructor body, so these are the values from before
    ''' the test changed them. Dispose writes them back.
    ''' </summary>
    Private ReadOnly _saved As Object() = {Config.Enabled, Config.LatestMoviesUrl, Config.RecordedTimestamp}

    ''' <summary>
    ''' Starts the stand-in server on a free port with one movie file, newer than the recorded time,
    ''' and points the checker's configuration at it.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(_movieFolder)
        Dim movieFile = Path.Combine(_movieFolder, _movieName & ".mkv")
        ' The file is empty; only its name and its last-write time are set, and the timestamps the
        ' tests expect equal that time.
        File.WriteAllText(movieFile, "")
        File.SetLastWriteTimeUtc(movieFile, _movieTime)

        Dim port = FreePort(False)
        Dim server = StartMono("I264Server.exe", String.Format("-folder ""{0}"" -port {1} -servicePort 0", _movieFolder, port), True)
        ' With output redirected, ReadLine blocks until the server prints its first line. The
        ' configuration is pointed at the server only after that line starts with "Listening".
        Assert.StartsWith("Listening", server.StandardOutput.ReadLine())

        Config.LatestMoviesUrl = String.Format("http://127.0.0.1:{0}/latestMovies", port)
        ' The recorded time is set one second before the movie's, so the movie counts as newer. A
        ' check then moves it to _movieTimestamp, or leaves it at this value when checking is off.
        Config.RecordedTimestamp = _movieTimestamp - 1
        NewMovieChecker.IsEnabled = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Notification hosts showing this movie were started by other processes, not by this test,
        ' so they are found by their command line and killed too.
        For Each p In _started.Concat(NotificationHostsShowing(_movieName))
            ' A process that has already exited throws InvalidOperationException on Kill, and the
            ' loop goes on to the next one.
            Try
                p.Kill()
                p.WaitForExit(5000)
            Catch ex As InvalidOperationException
            End Try
        Next
        ' The saved values are set back and then saved, so the file on disk holds them again for
        ' later tests.
        Config.Enabled = _saved(0)
        Config.LatestMoviesUrl = _saved(1)
        Config.RecordedTimestamp = _saved(2)
        ConfigurationManager.Save()
        Directory.Delete(_movieFolder, True)
    End Sub

    ''' <summary>
    ''' The host runs the autoStart list of DefaultConfiguration.json, whatever other tests saved.
    ''' </summary>
    <Fact>
    Public Sub ServiceHostAutoStartShowsNewMovieAndRecordsItsTime()
        ' A separate provider reads the shipped defaults, so their autoStart list can be copied
        ' without changing the ConfigurationManager's other loaded values.
        Dim defaults As New JsonConfigurationProvider()
        defaults.LoadDefaultConfigurations()
        Dim hostConfig = ConfigurationManager.GetConfiguration(Of ServiceHostConfiguration)()
        Dim savedAutoStart = hostConfig.AutoStartInvocations
        hostConfig.AutoStartInvocations = CType(defaults.GetConfigurationObject(GetType(ServiceHostConfiguration)), ServiceHostConfiguration).AutoStartInvocations
        ' The list is saved before the service host starts, so that process reads the default
        ' autoStart list.
        ConfigurationManager.Save()
        Try
            StartMono("I264Player.Services.exe", "", False)

            Assert.True(WaitFor(Function() NotificationHostsShowing(_movieName).Any()), "no notification host shows the movie")
            Assert.True(WaitFor(Function() NewMovieChecker.GetRecordedTimestamp() = _movieTimestamp), "the movie's time is not recorded")
            ' After a further second the host must still be running, so it has not exited right
            ' after showing the movie.
            Thread.Sleep(1000)
            Assert.True(NotificationHostsShowing(_movieName).All(Function(p) Not p.HasExited), "the notification host ended")
        Finally
            ' Only the value in memory is set back here; the Save in Dispose comes after it.
            ConfigurationManager.GetConfiguration(Of ServiceHostConfiguration)().AutoStartInvocations = savedAutoStart
        End Try
    End Sub

    <Fact>
    Public Sub DisabledCheckShowsNothing()
        ' With checking off, Check must show no host and leave the recorded time at the
        ' constructor's value, the movie's time minus one.
        NewMovieChecker.IsEnabled = False

        NewMovieChecker.Check()

        Assert.Empty(NotificationHostsShowing(_movieName))
        Assert.Equal(_movieTimestamp - 1, NewMovieChecker.GetRecordedTimestamp())
    End Sub

    <Fact>
    Public Sub UpdateLatestMovieTimestampRecordsNewestTime()
        ' This file is one day older, 1577750400. With the recorded time at 0 both files are
        ' newer, and the newest, 1577836800, must be returned and recorded.
        Dim older = Path.Combine(_movieFolder, "Older.mkv")
        File.WriteAllText(older, "")
        File.SetLastWriteTimeUtc(older, _movieTime.AddDays(-1))
        Config.RecordedTimestamp = 0

        Assert.Equal(_movieTimestamp, NewMovieChecker.UpdateLatestMovieTimestamp())
        Assert.Equal(_movieTimestamp, NewMovieChecker.GetRecordedTimestamp())
    End Sub

    <Fact>
    Public Sub NotificationHostExitsWithOwnCodeForUnknownType()
        ' The single argument is a quoted type name that resolves to no type, and the host is
        ' expected to end on its own with exit code 3.
        Dim host = StartMono("I264Player.NotificationHost.exe", """No.Such.Component, Nowhere""", False)

        Assert.True(host.WaitForExit(30000))
        Assert.Equal(3, host.ExitCode)
    End Sub

    Private Function StartMono(ByVal exe As String, ByVal args As String, ByVal redirect As Boolean) As Process
        Dim p = TestSupport.StartMono(exe, args, redirect)
        _started.Add(p)
        Return p
    End Function

    ''' <summary>
    ''' The notification host processes whose command line holds the given movie name.
    ''' </summary>
    Private Shared Function NotificationHostsShowing(ByVal movieName As String) As List(Of Process)
        Dim result As New List(Of Process)
        ' This works only on Linux. Each numeric entry under /proc is a process id, and its
        ' cmdline file holds the arguments separated by NUL, so Contains still finds each name
        ' within one argument.
        For Each procDir In Directory.GetDirectories("/proc")
            Dim pid As Integer
            If Integer.TryParse(Path.GetFileName(procDir), pid) Then
                ' A process can end between the directory listing and the read or GetProcessById;
                ' those IOException and ArgumentException cases are skipped.
                Try
                    Dim commandLine = File.ReadAllText(Path.Combine(procDir, "cmdline"))
                    If commandLine.Contains("I264Player.NotificationHost.exe") AndAlso commandLine.Contains(movieName) Then
                        result.Add(Process.GetProcessById(pid))
                    End If
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ArgumentException
                End Try
            End If
        Next
        Return result
    End Function

    Private Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        ' The condition is polled every 200 ms for 30 s. It is tested before the deadline, so a
        ' condition that turns true just at the deadline still passes.
        Dim deadline = DateTime.UtcNow.AddSeconds(30)
        Do Until condition()
            If DateTime.UtcNow > deadline Then
                Return False
            End If
            Thread.Sleep(200)
        Loop
        Return True
    End Function
End Class
