Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports TalvoMex.I264Player.Common

''' <summary>
''' Runs the engine once with no real input or output so that its font cache is built, without
''' blocking the player for long. Completion is tracked by a named manual-reset event that is shared
''' by every instance and by every process opening the same name.
''' </summary>
Public Class FontConfigCacheBuilder
    Inherits LoggableClass
    Implements IDisposable

    ''' <summary>
    ''' Shared fields allow one build process per application domain, whichever instance starts it.
    ''' </summary>
    Private Shared _buildEvent As EventWaitHandle
    Private Shared WithEvents _mplayerProcess As Process

    Private _receivedOutputEvent As ManualResetEvent
    Private _registeredHandle As RegisteredWaitHandle
    Private WithEvents _standardStreamReader As StandardStreamAsyncReader

    Private Shared _syncRoot As New Object
    Private disposedValue As Boolean = False        ' To detect redundant calls

    Public Event BuildComplete As EventHandler

    ''' <summary>
    ''' Kills a build still running when the application domain exits, so it does not outlive the
    ''' player.
    ''' </summary>
    Shared Sub New()
        AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf OnProcessExit
    End Sub

    Public ReadOnly Property IsCompleted() As Boolean
        Get
            ' A zero timeout polls without blocking. This throws if Start has not yet created
            ' _buildEvent.
            Return _buildEvent.WaitOne(0, False)
        End Get
    End Property

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing) below.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Start the build process
    ''' </summary>
    ''' <returns>False means returns immediately due to timeout.</returns>
    Public Function Start() As Boolean
        ' Returns True when the cache is already built or finishes within the waits below. On
        ' False, BuildComplete is raised later on a thread-pool thread.
        SyncLock _syncRoot
            Dim createdNew As Boolean

            ' creates a new event when called for the first time, from different instances
            If _buildEvent Is Nothing Then
                ' createdNew is True only when this call created the named event. Otherwise
                ' another instance or process owns the build, and this one only reports or waits.
                _buildEvent = New EventWaitHandle(False, EventResetMode.ManualReset, Utils.GenerateObjectName(Me.GetType.Assembly, "FontConfigCacheBuilderCompleteEvent"), createdNew)
            Else
                ' WaitHandle has already been created.
                createdNew = False
            End If

            ' Checks whether cache has been built before, or build has been completed by other process/instance.
            If Not createdNew AndAlso _buildEvent.WaitOne(0, False) Then
                ' The event is already signaled: the build finished earlier here or in another
                ' process.
                Return True
            End If

            ' Cache hasn't been built before or build hasn't completed yet.
            If Not createdNew Then
                ' Second call to execute same build process, defer until the first one finished.
                RegisterCompleteNotification()
                Return False
            End If
        End SyncLock

        ' Cache hasn't been built yet.

        ' Wait for output show up in Output Stream 
        _receivedOutputEvent = New ManualResetEvent(False)

        ThreadPool.QueueUserWorkItem(AddressOf DoBuild)

        ' Sample output:
        ' [ass] Using external font directory ./
        ' Timeout after 2 seconds if no output.
        Dim completed As Boolean
        ' The worst case blocks the caller about 3 seconds: 2000 ms for the first output, then
        ' 1000 ms for completion.
        If Not _receivedOutputEvent.WaitOne(2000, False) Then
            completed = False
        Else
            ' from the debug output, it seems most of time, build process takes 400 ms ~ 600 ms
            completed = _buildEvent.WaitOne(1000, False)
        End If

        If Not completed Then
            ' Late completion is reported through BuildComplete instead of the return value.
            RegisterCompleteNotification()
        End If

        Return completed
    End Function

    Public Sub WaitForComplete()
        ' Blocks with no timeout, and requires Start to have run first so that _buildEvent exists.
        _buildEvent.WaitOne()
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' dispose managed state (managed objects).
                SyncLock _syncRoot
                    If _receivedOutputEvent IsNot Nothing Then
                        ' Set before closing so that a thread waiting in DoBuild is released
                        ' rather than left on a closed handle.
                        _receivedOutputEvent.Set()
                        Thread.Sleep(10)
                        _receivedOutputEvent.Close()
                        _receivedOutputEvent = Nothing
                    End If

                    If _registeredHandle IsNot Nothing Then
                        ' Cancels a pending BuildComplete callback for this instance.
                        _registeredHandle.Unregister(Nothing)
                        _registeredHandle = Nothing
                    End If
                End SyncLock
            End If
        End If
        Me.disposedValue = True
    End Sub

    Private Sub _mplayerProcess_Exited(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Signaled before the cleanup, so waiters are released whatever happens below.
        _buildEvent.Set()

        SyncLock _syncRoot
            _standardStreamReader.Dispose()
            _standardStreamReader = Nothing

            RemoveHandler _mplayerProcess.Exited, AddressOf _mplayerProcess_Exited
            _mplayerProcess.Dispose()
            _mplayerProcess = Nothing
        End SyncLock
    End Sub

    ''' <summary>
    ''' Thread-pool worker. It starts the engine, feeds it one empty line, then waits up to 5 s for
    ''' output and 0.5 s for exit. A build still running after that is lowered to idle priority, and
    ''' its Exited handler signals completion.
    ''' </summary>
    Private Sub DoBuild(ByVal state As Object)
        Log.Info("DoBuild")

        Dim mpProcess As New Process()
        _mplayerProcess = mpProcess

        Dim location As String = Assembly.GetExecutingAssembly().Location

        With mpProcess.StartInfo
            .Arguments = "-rawvideo pal -demuxer rawvideo -vc null -vo null -fontconfig -ass -"
            .FileName = Path.Combine(Path.GetDirectoryName(location), MplayerProcess.MPLAYER_FILENAME)
            PlayerCoreUtils.SetMplayerEnvironmentVariables(mpProcess)
            .CreateNoWindow = True
            .RedirectStandardInput = True
            .RedirectStandardOutput = True
            .RedirectStandardError = False
            .UseShellExecute = False
            .WindowStyle = ProcessWindowStyle.Hidden

            Log.DebugFormat("MPlayer location: {0}", .FileName)
            Log.DebugFormat("Using arguments: {0}", .Arguments)
        End With

        ' Exited event would be hooked up to _mplayerProcess directly
        mpProcess.EnableRaisingEvents = True
        ' Hooked before Start so that an early exit is not missed.
        AddHandler mpProcess.Exited, AddressOf _mplayerProcess_Exited

        ' Prevent another process being started
        SyncLock _syncRoot
            Try
                ' start i264core.exe process
                Log.Info("Starting FontConfig cache creation process...")
                mpProcess.Start()
            Catch ex As Exception
                Log.Error("Unable to start FontConfig cache creation process ", ex)
                _buildEvent.Set()
                Return
            End Try

            Log.Info("FontConfig cache creation process started")

            ' Attach stream reader to stdout so we can monitor the output
            _standardStreamReader = New StandardStreamAsyncReader(mpProcess)
            _standardStreamReader.Start(True, False)
        End SyncLock

        ' Send an empty line to Stdin of external exe
        ' to trigger a build
        mpProcess.StandardInput.WriteLine()
        ' Closing stdin after the empty line ends the engine's input.
        mpProcess.StandardInput.Close()

        ' Tests indicate it takes ~1 second to complete cache building
        ' more likely due to file system latency. we don't want blocking 
        ' our own player.

        Log.Info("Waiting for output event")
        ' The result is not checked: after 5 s without output the exit check below runs anyway.
        _receivedOutputEvent.WaitOne(5000, False)

        Dim completed As Boolean
        Try
            ' Throws if the Exited handler has already disposed the process; that case counts as
            ' completed.
            completed = mpProcess.WaitForExit(500)
        Catch ex As Exception
            completed = True
        End Try

        If completed Then
            _buildEvent.Set()
        Else
            Try
                ' A build still running is moved to idle priority so it does not compete with
                ' playback.
                mpProcess.PriorityClass = ProcessPriorityClass.Idle
            Catch ex As InvalidOperationException
                ' probably process has exited, so BuildCompleteEvent has been signaled already
                _buildEvent.Set()
                Return
            End Try
        End If
    End Sub

    Private Sub OnBuildEventSignaled(ByVal state As Object, ByVal timeout As Boolean)
        ' Runs on a thread-pool thread, so handlers must marshal any UI work themselves.
        RaiseEvent BuildComplete(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Best effort: errors such as the process having already exited are swallowed.
    ''' </summary>
    Public Shared Sub KillBuilderProcess()
        If _mplayerProcess IsNot Nothing Then
            Try
                _mplayerProcess.Kill()
            Catch ex As Exception
                ' ignore
            End Try
        End If
    End Sub

    Private Shared Sub OnProcessExit(ByVal sender As Object, ByVal e As EventArgs)
        KillBuilderProcess()
    End Sub

    Private Sub OnStdOutDataReceived(ByVal sender As Object, ByVal e As StandardStreamDataReceivedEventArgs) Handles _standardStreamReader.StdOutDataReceived
        Log.Debug(e.Data)

        ' Nothing after Dispose, so late output is ignored.
        If _receivedOutputEvent Is Nothing Then
            Return
        End If

        ' Sample output of "cache build" command, we must ensure it is fontconfig temp
        ' [ass] Using external font directory ./fonts/
        ' [ass] Initializing font provider: fontconfig (with updating)
        ' If data is not null, we want to make sure at least it contains the messaging category.
        If e.Data IsNot Nothing AndAlso Not e.Data.Contains("[ass]") Then
            Return
        End If

        ' May throw InvalidOperationException if handle is closed
        Try
            _receivedOutputEvent.Set()
        Catch ex As Exception
            ' ignore it
        End Try
    End Sub

    Private Sub RegisterCompleteNotification()
        ' Fires once (executeOnlyOnce True) with no timeout, when any process sets the event.
        _registeredHandle = ThreadPool.RegisterWaitForSingleObject(_buildEvent, AddressOf OnBuildEventSignaled, Nothing, Timeout.Infinite, True)
    End Sub

End Class
