' Stand-in for the product's content server, which can't be had here: a plain program listening on
' 127.0.0.1 that answers from a folder of movie files. It serves the catalogue's newest movies
' (GET /latestMovies: a JSON array of {"Name", "Timestamp"}, newest first) over HTTP and the
' player's IClientServices over .NET Remoting TCP (see Catalogue.vb for what it answers); it runs
' the BitTorrent tracker (Tracker.vb), seeds its BitTorrent movies (Seeder.vb) and hosts the NAT
' traversal server (017).
' Start: mono bin/I264Server.exe [-folder <movie folder>] [-port <HTTP port>]
'        [-servicePort <Remoting port>] [-servicePath <object path>]
'        [-trackerPort <TCP port>] [-seedPort <UDP port>] [-natTraversalPort <TCP and UDP port>]
Imports System.Net
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Text
Imports MonoTorrent.Udt.NatTraversal
Imports Newtonsoft.Json

Module Program
    Public Sub Main(ByVal args As String())
        Dim settings As New ServerSettings(args)
        Dim catalogue As New Catalogue(settings.Folder)
        Dim channelProperties As New Hashtable From {{"port", settings.ServicePort}, {"bindTo", "127.0.0.1"}, {"machineName", "127.0.0.1"}}
        Dim seeder As New Seeder(settings.SeedPort, New Tracker(settings.TrackerPort), settings.NatTraversalPort)
        ChannelServices.RegisterChannel(New TcpServerChannel(channelProperties, Nothing), False)
        RemotingServices.Marshal(New ClientServices(settings.Folder, catalogue, seeder), settings.ServicePath)
        Using listener As New HttpListener(), natTraversalServer As New NatTraversalServer(settings.NatTraversalPort)
            listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", settings.Port))
            listener.Start()
            Console.WriteLine("Listening on 127.0.0.1:{0} and tcp://127.0.0.1:{1}/{2}, movies from {3}", settings.Port, settings.ServicePort, settings.ServicePath, settings.Folder)
            Do
                Dim context As HttpListenerContext = listener.GetContext()
                Try
                    Dim body As Byte()
                    If context.Request.Url.AbsolutePath = "/latestMovies" Then
                        body = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(catalogue.GetLatestMovies()))
                        context.Response.ContentType = "application/json; charset=utf-8"
                    Else
                        context.Response.StatusCode = 404
                        body = New Byte() {}
                    End If
                    context.Response.OutputStream.Write(body, 0, body.Length)
                Catch ex As Exception
                    Console.Error.WriteLine(ex)
                    context.Response.StatusCode = 500
                Finally
                    context.Response.Close()
                End Try
            Loop
        End Using
    End Sub
End Module
