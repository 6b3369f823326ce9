Imports System.Threading
Imports System.Threading.Tasks
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Configuration
Imports TalvoMex.I264Player.Common.Interfaces
Imports TalvoMex.I264Player.Common.Interfaces.Components
Imports TalvoMex.I264Player.MediaReceiver
Imports TalvoMex.I264Player.Remoting
Imports TalvoMex.I264Player.Services

''' <summary>
''' Tests that start the service host (bin/I264Player.Services.exe) run in this collection, alone:
''' the fixture configures an autoStart method before the first host starts and stops every host
''' of this bin/ when the collection is done.
''' </summary>
<CollectionDefinition("ServiceHost", DisableParallelization:=True)>
Public Class ServiceHostCollection
    Implements ICollectionFixture(Of ServiceHostFixture)
End Class

''' <summary>
''' Being a collection fixture, one instance is made before the first test of the "ServiceHost"
''' collection and disposed after the last.
''' </summary>
Public Class ServiceHostFixture
    Implements IDisposable

    Public Sub New()
        ' Running hosts are stopped before the configuration changes, so the next host reads the
        ' autoStart entry.
        StopHosts()
        Dim config = ConfigurationManager.GetConfiguration(Of ServiceHostConfiguration)()
        ' The whole list is replaced by this one entry. The assembly-qualified name lets the host
        ' load AutoStarted from the test assembly.
        config.AutoStartInvocations = {New AutoStartElement() With {.Name = "tests", .Type = GetType(AutoStarted).AssemblyQualifiedName, .MethodName = "Run"}}.ToList()
        ConfigurationManager.Save()
    End Sub

    ''' <summary>
    ''' Ids of the running service hosts started from this bin/ (Linux: /proc).
    ''' </summary>
    Public Shared Function HostProcessIds() As List(Of Integer)
        ' The executable's path is matched as a substring of each process's command line, which
        ' also catches hosts run under mono.
        Dim exe As String = GetType(ServiceHost).Assembly.Location
        Dim ids As New List(Of Integer)
        For Each dir As String In Directory.GetDirectories("/proc")
            Dim id As Integer
            ' A process can end between the listing and the read; the IOException is ignored and
            ' that process is skipped.
            Try
                ' Names that are not numbers are skipped before any file is read.
                If Integer.TryParse(Path.GetFileName(dir), id) AndAlso File.ReadAllText(Path.Combine(dir, "cmdline")).Contains(exe) Then
                    ids.Add(id)
                End If
            Catch ex As IOException
            End Try
        Next
        Return ids
    End Function

    ''' <summary>
    ''' Runs ServiceHost.Run, failing instead of hanging when no host comes up.
    ''' </summary>
    Public Shared Sub RunHost()
        ' Run executes on a pool thread, and Wait returns False after 60 s. An exception in Run
        ' surfaces from Wait as an AggregateException.
        Assert.True(Task.Run(AddressOf ServiceHost.Run).Wait(60000), "ServiceHost.Run did not return")
    End Sub

    ''' <summary>
    ''' Stops the hosts: SignalStop, then kills any host still running after 20 s.
    ''' </summary>
    Public Shared Sub StopHosts()
        ' With no host running, no stop signal is sent.
        If HostProcessIds().Count = 0 Then
            Return
        End If
        ' One signal reaches all hosts, and then each is given up to 20 s to exit.
        ServiceHost.SignalStop()
        For Each id As Integer In HostProcessIds()
            Try
                ' GetProcessById throws ArgumentException when the process has exited since the
                ' scan, so it is skipped.
                Using host As Process = Process.GetProcessById(id)
                    If Not host.WaitForExit(20000) Then
                        host.Kill()
                    End If
                End Using
            Catch ex As ArgumentException
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopHosts()
        ' Reload discards in-memory changes before the autoStart list is cleared and saved.
        ConfigurationManager.Reload()
        ConfigurationManager.GetConfiguration(Of ServiceHostConfiguration)().AutoStartInvocations = New List(Of AutoStartElement)()
        ConfigurationManager.Save()
    End Sub
End Class

''' <summary>
''' The autoStart method the fixture configures.
''' </summary>
Public Class AutoStarted
    ''' <summary>
    ''' Each process has its own copy. Only the host runs Run, so the probe reads True there while
    ''' this process keeps False.
    ''' </summary>
    Public Shared Ran As Boolean

    Public Shared Sub Run()
        Ran = True
    End Sub
End Class

''' <summary>
''' Made in the service host through the factory: answers what the host's process holds.
''' </summary>
Public Class HostProbe
    Implements IRemoteFunction

    ''' <summary>
    ''' This runs in the host process. "priority" and any other unlisted question fall to Case Else.
    ''' </summary>
    Public Function Invoke(state As Object) As Object Implements IRemoteFunction.Invoke
        Select Case CStr(state)
            Case "pid"
                Return Process.GetCurrentProcess().Id
            Case "autoStart"
                Return AutoStarted.Ran
            Case "receivers"
                Return BlockRaisingReceiver.Made
            Case Else
                Return ConfigurationManager.GetConfiguration(Of ServiceHostConfiguration)().ProcessPriority
        End Select
    End Function

    Public Shared Function Ask(question As String) As Object
        ' The factory makes the HostProbe in the host and returns a proxy. Using disposes it after
        ' the single call.
        Using probe As IRemoteFunction = RemotePlayerComponentFactory.CreateComponent(Of IRemoteFunction)(GetType(HostProbe))
            Return probe.Invoke(question)
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

''' <summary>
''' 010's byte array receiver that reports each requested block as received, and the download as
''' complete with the last one.
''' </summary>
Public Class BlockRaisingReceiver
    Inherits ByteArrayMediaReceiver

    ''' <summary>
    ''' Counted per process. The test expects 0 here and more than 0 in the host.
    ''' </summary>
    Public Shared Made As Integer

    Public Sub New()
        Made += 1
    End Sub

    Public Overrides Function ReceiveBlock(blockIndex As Integer) As Boolean
        OnBlockReceived(New BlockReceivedEventArgs(blockIndex))
        ' The Long arithmetic keeps the product from overflowing Integer. With a 65536-byte block
        ' size and 100000 bytes, block 0 gives 65536 < 100000, while block 1 gives 131072 ≥ 100000
        ' and completes the download.
        If (blockIndex + 1L) * BlockSize >= FileLength Then
            OnDownloadComplete()
        End If
        Return True
    End Function
End Class

<Collection("ServiceHost")>
Public Class ServiceHostTests

    <Fact>
    Public Sub RunStartsOneHostThatIsUpOnReturnAndASecondRunStartsNone()
        ServiceHostFixture.RunHost()
        Dim hosts = ServiceHostFixture.HostProcessIds()
        Assert.Single(hosts)
        ' The probe's process id equals the scanned one, which shows that factory components live
        ' in that host.
        Assert.Equal(hosts(0), HostProbe.Ask("pid"))

        ServiceHostFixture.RunHost()

        ' A second Run while a host is up leaves the same single host.
        Assert.Equal(hosts, ServiceHostFixture.HostProcessIds())
    End Sub

    <Fact>
    Public Sub HostStartedBesideARunningOneLeavesAtOnce()
        ServiceHostFixture.RunHost()
        Using second As Process = Utils.CreateManagedProcess(GetType(ServiceHost).Assembly.Location)
            second.Start()
            Try
                ' A second host started directly must exit by itself within 30 s.
                Assert.True(second.WaitForExit(30000))
            Finally
                If Not second.HasExited Then second.Kill()
            End Try
        End Using
        Assert.Single(ServiceHostFixture.HostProcessIds())
    End Sub

    <Fact>
    Public Sub ReceiverLivesInTheHostAndItsEventsReachTheCallerThroughTheWrapper()
        ServiceHostFixture.RunHost()
        Dim blocks As New List(Of Integer)
        Dim completed As New ManualResetEvent(False)
        ' The factory carries the receiver's type name and a 100000-byte array, and the receiver
        ' is built in the host.
        Using receiver As IMediaDataReceiver = RemotePlayerComponentFactory.CreateRemoteComponentByFactory(Of IMediaDataReceiver)(
                New MediaReceiverFactory(GetType(BlockRaisingReceiver).AssemblyQualifiedName, New Byte(99999) {}))
            AddHandler receiver.BlockReceived, Sub(sender, e)
                                                   ' The sender is the local wrapper, not an object
                                                   ' from the host.
                                                   Assert.Same(receiver, sender)
                                                   blocks.Add(e.BlockIndex)
                                               End Sub
            AddHandler receiver.DownloadComplete, Sub(sender, e) completed.Set()

            receiver.ReceiveBlock(0)
            receiver.ReceiveBlock(1)

            ' The events may arrive on another thread, so the test waits for completion before
            ' checking the blocks.
            Assert.True(completed.WaitOne(10000))
            Assert.Equal({0, 1}, blocks)
            Assert.Equal(100000L, receiver.FileLength)
        End Using
        ' Zero instances in this process shows the receiver was never constructed here.
        Assert.Equal(0, BlockRaisingReceiver.Made)
        Assert.True(CInt(HostProbe.Ask("receivers")) > 0)
    End Sub

    <Fact>
    Public Sub ConfiguredAutoStartMethodRunsInTheHost()
        ServiceHostFixture.RunHost()

        Assert.True(CBool(HostProbe.Ask("autoStart")))
    End Sub

    <Fact>
    Public Sub ConfigurationSavedHereIsReloadedInTheHost()
        ServiceHostFixture.RunHost()
        Try
            ' The change is made and saved in this process; the host only sees it through the
            ' file.
            ConfigurationManager.GetConfiguration(Of ServiceHostConfiguration)().ProcessPriority = "BelowNormal"
            ConfigurationManager.Save()

            ' Raises ConfigurationUpdated, on which Run has the host reload.
            ConfigurationManager.Reload()

            Assert.Equal("BelowNormal", HostProbe.Ask("priority"))
        Finally
            ' Priority goes back to Normal and is saved and reloaded, so the host drops the test
            ' value.
            ConfigurationManager.GetConfiguration(Of ServiceHostConfiguration)().ProcessPriority = "Normal"
            ConfigurationManager.Save()
            ConfigurationManager.Reload()
        End Try
    End Sub

    <Fact>
    Public Sub SignalStopEndsTheHost()
        ServiceHostFixture.RunHost()
        ' Single throws unless exactly one host is running.
        Using host As Process = Process.GetProcessById(ServiceHostFixture.HostProcessIds().Single())
            ServiceHost.SignalStop()

            Assert.True(host.WaitForExit(20000))
        End Using
    End Sub
End Class
