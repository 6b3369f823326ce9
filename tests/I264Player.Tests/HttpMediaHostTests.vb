Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports TalvoMex.I264Player.MediaHost
Imports TalvoMex.I264Player.MediaReceiver

''' <summary>
''' 004's HttpMediaHost serving 010's LocalFileMediaReceiver on 127.0.0.1, as the engine reads it.
''' </summary>
Public Class HttpMediaHostTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own temporary file, which Dispose deletes after the host and
    ''' receiver that read it are disposed.
    ''' </summary>
    Private ReadOnly _file As String = Path.GetTempFileName()
    Private ReadOnly _receiver As New LocalFileMediaReceiver()
    Private ReadOnly _host As New HttpMediaHost()

    ''' <summary>
    ''' Each test writes the file's contents first and then calls this, so the receiver is
    ''' initialised on the finished file before the host is given it to serve.
    ''' </summary>
    Private Sub Serve()
        _receiver.Initialize(_file)
        _host.SetReceiver(_receiver)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The host is disposed before the receiver it serves from, and the file is deleted only
        ' after both are disposed.
        _host.Dispose()
        _receiver.Dispose()
        File.Delete(_file)
    End Sub

    <Fact>
    Public Sub ServesARangeThatCrossesABlock()
        ' The bytes cycle through 0 to 250 (i Mod 251), so nearby offsets hold different values.
        ' For example, byte 65530 is 65530 - 251 * 261 = 19.
        Dim data = Enumerable.Range(0, 200000).Select(Function(i) CByte(i Mod 251)).ToArray()
        File.WriteAllBytes(_file, data)
        Serve()

        Dim request = CType(WebRequest.Create(_host.Url), HttpWebRequest)
        ' With no proxy, the request goes straight to the loopback URL.
        request.Proxy = Nothing
        ' The range covers bytes 65530 to 65545 inclusive, 16 bytes, and offset 65536 lies inside
        ' it.
        request.AddRange(65530L, 65545L)
        Using response = CType(request.GetResponse(), HttpWebResponse), body As New MemoryStream()
            response.GetResponseStream().CopyTo(body)
            Assert.Equal(HttpStatusCode.PartialContent, response.StatusCode)
            Assert.Equal(data.Skip(65530).Take(16).ToArray(), body.ToArray())
        End Using

        ' A range that ends past the file is served up to its last byte.
        request = CType(WebRequest.Create(_host.Url), HttpWebRequest)
        request.Proxy = Nothing
        request.Timeout = 10000
        ' The end, 300000, lies past the 200000-byte file, so the reply is cut to 199999, giving
        ' 10 bytes and a total of 200000 in Content-Range.
        request.AddRange(199990L, 300000L)
        Using response = CType(request.GetResponse(), HttpWebResponse), body As New MemoryStream()
            response.GetResponseStream().CopyTo(body)
            Assert.Equal("bytes 199990-199999/200000", response.Headers("Content-Range"))
            Assert.Equal(data.Skip(199990).ToArray(), body.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub AClientThatStopsReadingHasItsBufferFull()
        ' SetLength makes the file 256 MiB without writing any data, which is far more than a
        ' client that never reads can take in.
        Using stream = File.OpenWrite(_file)
            stream.SetLength(256L * 1024 * 1024)
        End Using
        Serve()
        Dim full As New ManualResetEvent(False)
        AddHandler _host.FetcherBufferFull, Sub(sender, e) full.Set()

        Dim url As New Uri(_host.Url)
        Using client As New TcpClient()
            ' The receive buffer is small and the client never reads, so the data the host sends
            ' soon has nowhere to go.
            client.ReceiveBufferSize = 4096
            client.Connect(url.Host, url.Port)
            ' The request line and a blank line are sent, with no Host or Range header, so the
            ' whole file is asked for.
            Dim request = Text.Encoding.ASCII.GetBytes("GET " & url.AbsolutePath & " HTTP/1.1" & vbCrLf & vbCrLf)
            client.GetStream().Write(request, 0, request.Length)
            ' The handler sets the event on whichever thread the host raises FetcherBufferFull,
            ' and the test waits for it for at most 20 s.
            Assert.True(full.WaitOne(20000), "FetcherBufferFull was not raised")
        End Using
    End Sub
End Class
