Imports System.Threading
Imports System.Reflection
Imports System.Diagnostics
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Configuration
Imports System.Xml.Serialization
Imports TalvoMex.I264Player.Common.Diagnostics
Imports log4net
Imports TalvoMex.I264Player.Common.Interfaces
Imports TalvoMex.I264Player.Remoting
Imports System.IO

Public NotInheritable Class ServiceHost
    ''' <summary>
    ''' Named event that any process can set through SignalStop. Auto-reset means one Set releases
    ''' Main's single wait.
    ''' </summary>
    Private Shared ReadOnly _exitSignal As New EventWaitHandle(False, EventResetMode.AutoReset, Utils.GenerateObjectName(GetType(RemotePlayerComponentFactory).Assembly, "PlayerServicesExitEvent"))
    ''' <summary>
    ''' The same name is used by callers of Run and by the host's Main, so both sides open the same
    ''' kernel event.
    ''' </summary>
    Private Shared ReadOnly StartupCompletedEventName As String = Utils.GenerateObjectName(GetType(RemotePlayerComponentFactory).Assembly, "PlayerServicesStartupCompleteEvent")

    Private Shared ReadOnly Log As ILog = LoggingUtils.GetStaticLog(GetType(ServiceHost))

    Private Shared ReadOnly _syncRoot As New Object()

    Private Sub New()
    End Sub

    Private Shared Sub OnConfigurationUpdated(sender As Object, e As EventArgs)
        ServiceHostReloadConfiguration()
    End Sub

    Public Shared Sub Run()
        ' Serializes Run calls within this process so that concurrent callers cannot each launch a
        ' host.
        SyncLock _syncRoot
            '' block until the event is signaled, which will happen once the service host has completed starting up
            Using startupCompletedEvent As EventWaitHandle = CreateStartupCompletedEvent()
                ' A zero timeout checks without blocking. If the event is already set, a host has
                ' finished starting and nothing is launched.
                If WaitForStartup(startupCompletedEvent, 0) Then
                    Return
                End If

                Dim serviceHostProcess As New Process()
                Dim processPath As String = Assembly.GetExecutingAssembly().Location
                ' Starts this same assembly as a new process, and that process runs Main.
                serviceHostProcess = Utils.CreateManagedProcess(processPath)

                '' initialize the service component
                serviceHostProcess.Start()
                ' UGLY HACK - we prevent the "bouncing" start task bar button after service host started it's own process 
                serviceHostProcess.Close()
                ' There is no timeout, so this returns only once the child sets the event.
                WaitForStartup(startupCompletedEvent, Timeout.Infinite)

                ' add event handler for force reload of configuration file
                AddHandler ConfigurationManager.ConfigurationUpdated, AddressOf OnConfigurationUpdated
            End Using
        End SyncLock
    End Sub

    Public Shared Sub SignalStop()
        ' The host is going away, so configuration changes no longer go to it.
        RemoveHandler ConfigurationManager.ConfigurationUpdated, AddressOf OnConfigurationUpdated
        _exitSignal.Set()
        ' Mono keeps named events inside one process: there the host is asked to set its own.
        If Not Utils.IsRunningOnWindows AndAlso RemotingHelper.IsServerRunning() Then
            Using invoker As IRemoteInvoker = RemotePlayerComponentFactory.CreateComponent(Of IRemoteInvoker, ExitInvoker)()
                invoker.Invoke(Nothing)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Sets the exit signal in the process that makes it, the service host.
    ''' </summary>
    Private Class ExitInvoker
        Inherits RemoteInvokerBase

        Public Overrides Sub Invoke(state As Object)
            _exitSignal.Set()
        End Sub
    End Class

    ''' <summary>
    ''' Mono keeps named events inside one process: there a host has started once its channel answers.
    ''' </summary>
    Private Shared Function WaitForStartup(startupCompletedEvent As EventWaitHandle, millisecondsTimeout As Integer) As Boolean
        If Utils.IsRunningOnWindows Then
            Return startupCompletedEvent.WaitOne(millisecondsTimeout)
        End If
        Do Until RemotingHelper.IsServerRunning()
            If millisecondsTimeout = 0 Then
                Return False
            End If
            Thread.Sleep(100)
        Loop
        Return True
    End Function

    <STAThread()> _
    Friend Shared Sub Main()
        UnhandledExceptionHandler.Register()
        ErrorReportManager.Instance.EnsureInitialization()

        Dim singletonMutex As Mutex = Nothing
        Dim startupCompletedEvent As EventWaitHandle = Nothing

        Try
            ' check if another instance is already running to avoid an chaos
            Dim isSingleInstance As Boolean
            ' The named mutex exists while any process holds a handle to it. isSingleInstance is
            ' False in a second copy, which leaves through Finally and Environment.Exit(0).
            singletonMutex = New Mutex(False, Utils.GenerateObjectName("SingletonMutex"), isSingleInstance)

            If Not isSingleInstance Then
                Return
            End If

            ' The server is registered before startup is signalled, so clients released from Run
            ' can call in at once. Where named mutexes stay inside one process (Mono), the channel,
            ' which one host alone can hold, keeps a second host out.
            If Not RemotingHelper.RegisterServer() Then
                Return
            End If

            startupCompletedEvent = CreateStartupCompletedEvent()
            startupCompletedEvent.Set()

            '' invoke additional configured auto start invocations
            Dim config As ServiceHostConfiguration = ConfigurationManager.GetConfiguration(Of ServiceHostConfiguration)()

            Log.DebugFormat("AutoStart count: {0}", config.AutoStartInvocations.Count)
            'filter out duplicates, just in case
            config.AutoStartInvocations = config.AutoStartInvocations.Distinct().ToList()
            Log.DebugFormat("AutoStart count (after duplicates removed): {0}", config.AutoStartInvocations.Count)

            For Each metadata As AutoStartElement In config.AutoStartInvocations

                Log.InfoFormat("Invoking {0} in {1}", metadata.MethodName, metadata.Type)
                Try
                    ' With throwOnError set to True, an unknown type throws here. The exception is
                    ' logged and the loop moves on to the next entry.
                    Dim targetType As Type = Type.GetType(metadata.Type, True)
                    ' Only a public static method with no parameters matches. If none is found, mi
                    ' is Nothing and the Invoke below throws, so the entry is only logged.
                    Dim mi As MethodInfo = targetType.GetMethod(metadata.MethodName, BindingFlags.Static Or BindingFlags.Public, Nothing, Type.EmptyTypes, Nothing)
                    mi.Invoke(Nothing, Nothing)
                Catch ex As Exception
                    Log.WarnFormat("Error while invoking {0}: {1}", metadata.MethodName, ex)
                End Try
            Next

            ' set process priority...
            Utils.TrySetProcessPriorityByString(Process.GetCurrentProcess(), config.ProcessPriority)

            ' block until signaled to stop the service host
            _exitSignal.WaitOne(Timeout.Infinite, True)

            ' be nice to all our clients and wait for future remoting calls for a moment, so they will not get an error
            Thread.Sleep(5000)
        Catch ex As Exception
            ' Rethrowing skips the Environment.Exit below once Finally has run.
            System.Windows.Forms.MessageBox.Show(ex.ToString())
            ErrorReportManager.Instance.GenerateReport("Service host initialization error", ex)
            Throw
        Finally
            Log.InfoFormat("Exiting")
            UnhandledExceptionHandler.DisplayErrorDialog = False
            If _exitSignal IsNot Nothing Then
                _exitSignal.Close()
            End If

            ' When the last handle closes, the named event disappears, so a later Run starts a new
            ' host.
            If startupCompletedEvent IsNot Nothing Then
                startupCompletedEvent.Close()
            End If

            If singletonMutex IsNot Nothing Then
                singletonMutex.Close()
            End If
        End Try

        ' Ends the process even if foreground threads started by auto-start methods are still
        ' running.
        Environment.Exit(0)
    End Sub

    Private Shared Function CreateStartupCompletedEvent() As EventWaitHandle
        ' Opens the existing event if one with this name already exists. It starts unset and stays
        ' set once signalled.
        Return New EventWaitHandle(False, EventResetMode.ManualReset, StartupCompletedEventName)
    End Function

    Private Shared Sub ServiceHostReloadConfiguration()
        ' The reload runs through a remote invoker, so it applies in the process that owns the
        ' invoker.
        Using remoteCmd As IRemoteInvoker = RemotePlayerComponentFactory.CreateComponent(Of IRemoteInvoker)(GetType(ReloadConfigurationInvoker))
            remoteCmd.Invoke(Nothing)
        End Using
    End Sub
End Class
