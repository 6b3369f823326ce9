' Part of the content server's stand-in (see Program.vb): its settings, each given as
' "-name value" on the command line.
Public Class ServerSettings
    Public Property Folder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "movies")
    Public Property Port As Integer = 8264
    ''' <summary>The .NET Remoting TCP port and object path of IClientServices (i264://127.0.0.1:44264/ClientServices?id=...).</summary>
    Public Property ServicePort As Integer = 44264
    Public Property ServicePath As String = "ClientServices"

    Public Sub New(ByVal args As String())
        For i = 0 To args.Length - 2 Step 2
            Select Case args(i)
                Case "-folder" : Folder = Path.GetFullPath(args(i + 1))
                Case "-port" : Port = Integer.Parse(args(i + 1))
                Case "-servicePort" : ServicePort = Integer.Parse(args(i + 1))
                Case "-servicePath" : ServicePath = args(i + 1)
                Case Else : Throw New ArgumentException("Unknown setting " & args(i))
            End Select
        Next
    End Sub
End Class
