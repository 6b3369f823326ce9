Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' What several test classes need: waiting for a condition, a free port, a program of bin/ run
''' under mono.
''' </summary>
Public Module TestSupport

    ''' <summary>
    ''' Checks the condition every 100 ms and fails once the given seconds have passed.
    ''' </summary>
    Public Sub WaitFor(condition As Func(Of Boolean), what As String, Optional seconds As Integer = 60)
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        Do Until condition()
            Assert.True(DateTime.Now < deadline, "Timed out waiting for " & what)
            Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>
    ''' A port on 127.0.0.1 that was free a moment ago.
    ''' </summary>
    Public Function FreePort(udp As Boolean) As Integer
        If udp Then
            Using client As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
                Return DirectCast(client.Client.LocalEndPoint, IPEndPoint).Port
            End Using
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Try
            Return DirectCast(listener.LocalEndpoint, IPEndPoint).Port
        Finally
            listener.Stop()
        End Try
    End Function

    ''' <summary>
    ''' Starts an executable of the output folder under mono.
    ''' </summary>
    Public Function StartMono(exe As String, args As String, redirect As Boolean) As Process
        Dim info As New ProcessStartInfo("mono", String.Format("""{0}"" {1}", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe), args))
        info.UseShellExecute = False
        info.RedirectStandardOutput = redirect
        Return Process.Start(info)
    End Function
End Module
