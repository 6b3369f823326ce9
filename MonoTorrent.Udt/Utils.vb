Imports System.IO
Imports System.Threading

Friend Module Utils

    ''' <summary>
    ''' Reads exactly count bytes from stream without holding a thread, then calls callback once with
    ''' a getter that returns them, or throws what went wrong: TimeoutException when they have not
    ''' all come within timeout milliseconds, EndOfStreamException when the stream ends first.
    ''' </summary>
    Public Sub ReadBytesFromStreamAsync(stream As Stream, count As Integer, timeout As Integer, callback As Action(Of Func(Of Byte())))
        Dim buffer(count - 1) As Byte
        Dim received = 0
        Dim completed = 0
        Dim timer As Timer = Nothing
        Dim complete = Sub(getter As Func(Of Byte()))
                           If Interlocked.Exchange(completed, 1) = 0 Then
                               timer.Dispose()
                               callback(getter)
                           End If
                       End Sub
        Dim fail = Sub(ex As Exception)
                       complete(Function() As Byte()
                                    Throw ex
                                End Function)
                   End Sub
        Dim onRead As AsyncCallback = Nothing
        onRead = Sub(ar)
                     Try
                         Dim n = stream.EndRead(ar)
                         If n = 0 Then Throw New EndOfStreamException()
                         received += n
                         If received < count Then
                             stream.BeginRead(buffer, received, count - received, onRead, Nothing)
                         Else
                             complete(Function() buffer)
                         End If
                     Catch ex As Exception
                         fail(ex)
                     End Try
                 End Sub

        timer = New Timer(Sub() fail(New TimeoutException()), Nothing, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        timer.Change(timeout, Threading.Timeout.Infinite)
        Try
            stream.BeginRead(buffer, 0, count, onRead, Nothing)
        Catch ex As Exception
            fail(ex)
        End Try
    End Sub

End Module
