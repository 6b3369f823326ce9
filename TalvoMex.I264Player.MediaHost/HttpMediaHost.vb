' Serves media data from an IMediaDataReceiver to a player over HTTP on a local URL. SetReceiver
' starts a listener and builds a URL with a random path. Each request for that path gets its own
' ClientProcessor: its constructor parses an optional single byte range and sets the status and
' headers, and Start then streams that range on its own thread, pulling blocks from the receiver
' and handing them to a separate writer thread. The host tracks processors in a list guarded by
' _syncRoot, removes each one when it raises Disposed, and disposes the rest with itself. A
' stalled write is reported as FetcherBufferFull, forwarded from the processor through the host's
' own event.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports log4net
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Diagnostics
Imports TalvoMex.I264Player.Common.Interfaces.Components
Imports TalvoMex.I264Player.MediaHost.Http

Public Class HttpMediaHost
    Inherits PlayerComponentBase
    Implements IMediaHost

    Partial Private Class ClientProcessor
        Inherits LoggableClass
        Implements IDisposable

#Region "Constants"
        Const MSG_BadRequest As String = "Bad request"
        Const MSG_RequestedRangeNotSatisfiable As String = "Requested range not satisfiable"
        ''' <summary>
        ''' Milliseconds between retries of ReceiveBlock while a block is missing; an arriving block
        ''' can cut the wait short through _blockArrivedEvent.
        ''' </summary>
        Const READ_TRIAL_INTERVAL As Integer = 500
        ''' <summary>
        ''' Polling step, in milliseconds, while waiting for the writer thread; each step also
        ''' checks for termination.
        ''' </summary>
        Const WRITE_BLOCKED_PERIOD As Integer = 100
        ''' <summary>
        ''' After this many milliseconds blocked on one write, FetcherBufferFull is signalled: 20
        ''' steps of WRITE_BLOCKED_PERIOD.
        ''' </summary>
        Const WRITE_BLOCKED_INTERVAL As Integer = 2000
#End Region

        Public Event Disposed As EventHandler
        Public Event FetcherBufferFull As EventHandler

#Region "Private fields"
        ''' <summary>
        ''' Set by OnBlockArrived on the receiver's thread, and waited on by Process together with
        ''' _terminationEvent.
        ''' </summary>
        Private _blockArrivedEvent As AutoResetEvent = New AutoResetEvent(False)
        Private _context As SimpleHttpContext
        ''' <summary>
        ''' Next byte to send. Process updates it with Interlocked because OnBlockArrived reads it
        ''' from another thread.
        ''' </summary>
        Private _curPos As Long
        ''' <summary>
        ''' Inclusive last byte to send, so the response carries _endPos - _curPos + 1 bytes.
        ''' </summary>
        Private _endPos As Long
        Private _outputStream As Stream
        Private _processThread As Threading.Thread
        Private WithEvents _receiver As IMediaDataReceiver
        Private _terminationEvent As ManualResetEvent = New ManualResetEvent(False)
        ''' <summary>
        ''' An Integer rather than a Boolean so that Interlocked.Exchange can make Dispose run its
        ''' body exactly once across threads.
        ''' </summary>
        Private disposedValue As Integer
#End Region

#Region "Constructor"
        Sub New(receiver As IMediaDataReceiver, context As SimpleHttpContext)
            MyBase.New()

            Log.Debug("Instance created")
            _receiver = receiver
            _context = context

            'Setup common headers.
            _context.AddHeader("Accept-Ranges", "bytes")
            ' The same values go on every response, including the error responses sent from this
            ' constructor.
            _context.AddHeader("Server", String.Format("{0}/{1}", My.Application.Info.AssemblyName, My.Application.Info.Version))
            _context.AddHeader("Connection", "close") 'Partial support; no keep-alive.

            'Process Range header if any.
            Dim RangeStr As String = _context.RequestHeaders("Range")
            ' With no Range header the whole file is sent with status 200. For a zero-length file
            ' _endPos becomes -1, so Process sends nothing.
            If RangeStr Is Nothing Then
                'No range header found. Send whole file.
                Log.Debug("Range header not found, sending whole file.")
                With _context
                    .StatusCode = 200
                    .StatusDescription = "OK"
                    .ContentLength = _receiver.FileLength
                End With
                _curPos = 0
                _endPos = _receiver.FileLength - 1
            Else
                'Range header found. Send only requested block(s).
                Log.DebugFormat("Range: {0}", RangeStr)

                ' Only one range of the form bytes=start-end is accepted. A list of ranges or any
                ' other unit fails the match and gets a 400, as does "bytes=-".
                Dim RangeMatch As Match = Regex.Match(RangeStr, "^bytes=(?<start>\d*)-(?<end>\d*)$", RegexOptions.Singleline)
                If Not RangeMatch.Success OrElse _
                        (RangeMatch.Groups("start").Length = 0 AndAlso _
                        RangeMatch.Groups("end").Length = 0) Then
                    'Invalid range header.
                    Log.Warn("Invalid or unsupported range header, closing connection.")
                    SendStatus400()
                    Exit Sub
                End If

                If RangeMatch.Groups("start").Length > 0 Then
                    ' The group holds digits only, so TryParse fails only on overflow, and that is
                    ' answered with 416.
                    If Not Int64.TryParse(RangeMatch.Groups("start").Value, _curPos) Then
                        Log.Warn("Range start is too big.")
                        SendStatus416()
                        Exit Sub
                    End If
                Else
                    ' A missing start marks a suffix range, which is resolved below once the end
                    ' is known.
                    _curPos = -1
                End If
                Dim MaxRight As Int64 = _receiver.FileLength - 1
                If RangeMatch.Groups("end").Length > 0 Then
                    ' An end too large for Int64 is treated as open-ended, not as an error.
                    If Not Int64.TryParse(RangeMatch.Groups("end").Value, _endPos) Then
                        Log.Warn("Range end is too big, ignoring.")
                        _endPos = MaxRight
                    End If
                Else
                    _endPos = MaxRight
                End If

                If _curPos = -1 Then
                    ' For a suffix range the parsed end is a byte count from the end of the file.
                    ' With FileLength 1000, "bytes=-300" gives _curPos 700 and _endPos 999.
                    ' "bytes=-2000" gives -1000 and is rejected below with 416.
                    _curPos = _receiver.FileLength - _endPos
                    _endPos = MaxRight
                End If
                ' An end past the file is clamped: "bytes=100-5000" on a 1000-byte file becomes
                ' 100-999.
                If _endPos > MaxRight Then _endPos = MaxRight

                ' A start at or past the end of the file, such as "bytes=1000-" on 1000 bytes,
                ' cannot be served.
                If _curPos > MaxRight OrElse _curPos < 0 Then
                    Log.WarnFormat("Range start is invaild: {0}", _curPos)
                    SendStatus416()
                    Exit Sub
                ElseIf _endPos < _curPos Then
                    Log.WarnFormat("Range end is invaild: {0}", _endPos)
                    SendStatus416()
                    Exit Sub
                End If

                'No error. Send status code 206 (Partial content) and appropriate headers.
                With _context
                    .StatusCode = 206
                    .StatusDescription = "Partial content"
                    .AddHeader("Content-Range", String.Format("bytes {0}-{1}/{2}", _curPos, _endPos, _receiver.FileLength))
                    ' Example: bytes 100-999 of 1000 gives Content-Range "bytes 100-999/1000" and
                    ' Content-Length 900.
                    .ContentLength = _endPos - _curPos + 1
                End With
            End If

            'Set MIME type header (both responses)
            _context.ResponseHeaders("Content-Type") = _receiver.MimeType
        End Sub
#End Region


#Region "IDisposable implementation"
        Public Sub Dispose() Implements IDisposable.Dispose
            'Do not change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) below.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        ''' <summary>
        ''' Must follow construction, because the headers set there have to be in place before the
        ''' write stream is obtained. Process depends on _outputStream being set here.
        ''' </summary>
        Public Sub Start()
            Log.Info("Starting process.")
            _outputStream = _context.GetWriteStream()
            _processThread = New Threading.Thread(AddressOf Process)
            _processThread.Start()
        End Sub

        ''' <summary>
        ''' Serves _curPos.._endPos block by block: waits for each block to arrive, then hands the
        ''' bytes to WriteThread. A write that stays blocked for WRITE_BLOCKED_INTERVAL means the
        ''' player has stopped reading because its buffer is full, which raises FetcherBufferFull.
        ''' Ends when the range is sent, the client goes away or Dispose is called, then disposes
        ''' itself on the thread pool, because Dispose joins this thread.
        ''' </summary>
        Private Sub Process()
            ' The block buffer is reused for every block. This works because Process refills it
            ' only after the writer thread has signalled WriteCompleteEvent.
            LoggingUtils.Enter(Log, "Process")
            Dim blockSize As Integer = _receiver.BlockSize
            Dim buffer(blockSize - 1) As Byte
            Dim waitHandles As WaitHandle() = {_terminationEvent, _blockArrivedEvent}
            Dim bufferFullEvent As New ManualResetEvent(False)
            ' The buffer-full notification runs on a thread-pool thread, so the event handlers
            ' never delay this loop. The event itself is passed as state so that the callback can
            ' reset it.
            Dim bufferFullWait = ThreadPool.RegisterWaitForSingleObject(bufferFullEvent, AddressOf OnFetcherBufferFull, bufferFullEvent, Timeout.Infinite, False)
            Dim writeState As New WriteThreadState(_outputStream)
            Dim writer As New Threading.Thread(AddressOf WriteThread)
            ' A background thread does not keep the process alive if the Finally block below never
            ' gets to join it.
            writer.IsBackground = True
            writer.Start(writeState)
            Try
                Do While Interlocked.Read(_curPos) <= _endPos
                    ' Example: with blockSize 65536 and _curPos 70000, this is block 1 and start
                    ' is 70000 - 65536 = 4464.
                    Dim blockIndex As Integer = CInt(_curPos \ blockSize)
                    Do Until _receiver.ReceiveBlock(blockIndex)
                        ' WaitAny returns 0 only for _terminationEvent, which ends serving. A
                        ' timeout or a block arrival leads to another ReceiveBlock attempt.
                        If WaitHandle.WaitAny(waitHandles, READ_TRIAL_INTERVAL) = 0 Then Exit Sub
                    Loop
                    Dim start As Integer = CInt(_curPos - CLng(blockIndex) * blockSize)
                    ' The value ReadBlock returns is used as the block's data length. The count is
                    ' the bytes from start to that length, capped by what is left of the range, so
                    ' the last block is cut at _endPos.
                    Dim count As Integer = CInt(Math.Min(_receiver.ReadBlock(blockIndex, buffer, 0) - start, _endPos - _curPos + 1))
                    If count <= 0 Then
                        Log.WarnFormat("Block {0} holds no data at {1}, closing.", blockIndex, _curPos)
                        Exit Sub
                    End If

                    writeState.Buffer = New ArraySegment(Of Byte)(buffer, start, count)
                    writeState.StartWriteEvent.Set()
                    Dim blockedFor As Integer = 0
                    ' A write that does not finish within WRITE_BLOCKED_PERIOD is polled again, so
                    ' that termination is still noticed while the client is not reading.
                    Do Until writeState.WriteCompleteEvent.WaitOne(WRITE_BLOCKED_PERIOD)
                        If _terminationEvent.WaitOne(0) Then Exit Sub
                        blockedFor += WRITE_BLOCKED_PERIOD
                        ' The exact equality fires the notification once per blocked block, not on
                        ' every later step.
                        If blockedFor = WRITE_BLOCKED_INTERVAL Then bufferFullEvent.Set()
                    Loop
                    ' The writer thread records its failure here and still signals completion, so
                    ' a broken connection stops the loop without a hang.
                    If writeState.Exception IsNot Nothing Then Exit Sub
                    ' The position advances only after the bytes are written, so OnBlockArrived
                    ' never looks ahead of the data actually sent.
                    Interlocked.Add(_curPos, count)
                Loop
                Log.Info("The requested range is sent.")
            Catch ex As Exception
                Log.Warn("Exception while serving the request: ", ex)
            Finally
                ' Stop is set before the writer is woken so that it leaves its loop instead of
                ' writing the stale segment again. The join comes before the events are disposed.
                writeState.Stop = True
                writeState.StartWriteEvent.Set()
                writer.Join()
                ' The wait is unregistered before bufferFullEvent is closed, so the thread-pool
                ' wait is never left holding a closed handle.
                bufferFullWait.Unregister(Nothing)
                bufferFullEvent.Close()
                writeState.Dispose()
                ThreadPool.QueueUserWorkItem(AddressOf Dispose)
                LoggingUtils.Exit(Log, "Process")
            End Try
        End Sub

#Region "Helper methods"
        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Returns 0 only for the first caller, so Dispose called from both Process and the
            ' host runs the cleanup once.
            If Interlocked.Exchange(disposedValue, 1) = 0 Then
                Log.Info("Dispose called")
                If disposing Then
                    ' Signalled first so that the waits in Process exit before this thread joins
                    ' it.
                    _terminationEvent.Set()
                    'Dispose managed resources.
                    If _outputStream IsNot Nothing Then _outputStream.Close()
                    If _processThread IsNot Nothing Then
                        ' Joining from the processing thread itself would never return. That is
                        ' why Process hands its own disposal to the thread pool.
                        _processThread.Join()
                        _processThread = Nothing
                    End If
                    If _outputStream IsNot Nothing Then
                        _outputStream.Dispose()
                        _outputStream = Nothing
                    End If
                    If _context IsNot Nothing Then
                        _context.Close()
                        _context = Nothing
                    End If
                    _receiver = Nothing
                    If _blockArrivedEvent IsNot Nothing Then
                        _blockArrivedEvent.Close()
                        _blockArrivedEvent = Nothing
                    End If
                    If _terminationEvent IsNot Nothing Then
                        _terminationEvent.Close()
                        _terminationEvent = Nothing
                    End If
                    ' The host uses this to detach its handlers and remove the processor from its
                    ' list.
                    RaiseEvent Disposed(Me, EventArgs.Empty)
                End If
            End If
        End Sub
#End Region

#Region "Event handlers"
        ''' <summary>
        ''' A WaitCallback-shaped overload, so that Process can queue Dispose on the thread pool.
        ''' </summary>
        Private Sub Dispose(ByVal state As Object)
            Dispose()
        End Sub
        Private Sub OnBlockArrived(ByVal sender As Object, ByVal e As BlockReceivedEventArgs) Handles _receiver.BlockReceived
            Log.DebugFormat("OnBlockArrived: {0}", e.BlockIndex)
            If disposedValue Then Exit Sub
            ' A local copy, because Dispose may set the field to Nothing on another thread between
            ' the check and its use.
            Dim Receiver As IMediaDataReceiver = _receiver
            If Receiver Is Nothing Then Exit Sub
            '_curPos is always less than or equal to the actual position.
            If Interlocked.Read(_curPos) \ Receiver.BlockSize = e.BlockIndex Then
                Try
                    ' Dispose may already have closed the event, so a failed Set is ignored.
                    _blockArrivedEvent.Set()
                Catch ex As Exception
                End Try
            End If
        End Sub
        ''' <summary>
        ''' Runs on a thread-pool thread whenever bufferFullEvent is set. Resetting the event
        ''' afterwards stops the repeating registered wait from firing again until the next stalled
        ''' write.
        ''' </summary>
        Private Sub OnFetcherBufferFull(state As Object, timeout As Boolean)
            Dim bufferFullEvent As EventWaitHandle = TryCast(state, EventWaitHandle)
            Try
                RaiseEvent FetcherBufferFull(Me, EventArgs.Empty)
            Catch ex As Exception
                Log.Warn("Exception while processing FetcherBufferFull event: ", ex)
            End Try
            Try
                ' Process may have closed the event already.
                bufferFullEvent.Reset()
            Catch ex As ObjectDisposedException
            End Try
        End Sub
        ''' <summary>
        ''' Performs one blocking Write per StartWriteEvent signal, so that Process can time a write
        ''' without being stuck inside it.
        ''' </summary>
        Private Sub WriteThread(state As Object)
            LoggingUtils.Enter(Log, "WriteThread")
            Dim writeState As WriteThreadState = TryCast(state, WriteThreadState)
            If writeState Is Nothing Then
                Throw New ArgumentException("Invalid state object.", "state")
            End If

            Try
                With writeState
                    Do
                        .StartWriteEvent.WaitOne()
                        If .Stop Then Exit Sub
                        ' Buffer is set by Process before StartWriteEvent, and Process leaves it
                        ' untouched until WriteCompleteEvent.
                        .Stream.Write(.Buffer.Array, .Buffer.Offset, .Buffer.Count)
                        .Buffer = Nothing
                        .WriteCompleteEvent.Set()
                    Loop
                End With
            Catch ex As Exception
                Log.Warn("Exception in WriteThread: ", ex)
                ' Exception must be set before WriteCompleteEvent, because Process reads it right
                ' after its wait ends.
                writeState.Exception = ex
                writeState.WriteCompleteEvent.Set()
            Finally
                LoggingUtils.Exit(Log, "WriteThread")
            End Try
        End Sub
#End Region

#Region "Helper methods"
        ''' <summary>
        ''' Ends the constructor: after the response is sent and the processor disposed, the
        ''' exception tells GetHttpContextCallback not to start it.
        ''' </summary>
        Private Sub SendStatus400()
            Log.Warn("Sending status 400.")
            With _context
                .StatusCode = 400
                .StatusDescription = MSG_BadRequest
                .Close(Encoding.UTF8.GetBytes(MSG_BadRequest))
            End With
            Dispose()
            Throw New UnservableRequestException(MSG_BadRequest)
        End Sub
        Private Sub SendStatus416()
            Log.Warn("Sending status 416.")
            With _context
                .StatusCode = 416
                .StatusDescription = MSG_RequestedRangeNotSatisfiable
                .AddHeader("Content-Range", String.Format("bytes */{0}", _receiver.FileLength))
                .Close(Encoding.UTF8.GetBytes(MSG_RequestedRangeNotSatisfiable))
            End With
            Dispose()
            Throw New UnservableRequestException(MSG_RequestedRangeNotSatisfiable)
        End Sub
        Private Sub WriteCallback(ByVal ar As IAsyncResult)
            LoggingUtils.Verbose(Log, "WriteCallback is called")
            Try
                DirectCast(ar.AsyncState, EventWaitHandle).Set()
            Catch ex As ObjectDisposedException
            End Try
        End Sub
#End Region


        ''' <summary>
        ''' Handoff between Process and WriteThread: one segment at a time, StartWriteEvent for
        ''' "write this", WriteCompleteEvent for "done", with Stop and Exception travelling in each
        ''' direction.
        ''' </summary>
        Private Class WriteThreadState
            Implements IDisposable

            Public ReadOnly StartWriteEvent As AutoResetEvent = New AutoResetEvent(False)
            Public ReadOnly WriteCompleteEvent As AutoResetEvent = New AutoResetEvent(False)
            Public ReadOnly Stream As Stream
            ''' <summary>
            ''' The segment for the next write. It is set by Process and cleared by the writer once
            ''' the write is done.
            ''' </summary>
            Public Buffer As ArraySegment(Of Byte)
            Public [Stop] As Boolean = False
            Public Exception As Exception
            Private disposedValue As Boolean = False        ' To detect redundant calls

            Sub New(ByVal stream As Stream)
                Me.Stream = stream
            End Sub

            ' IDisposable
            Protected Overridable Sub Dispose(ByVal disposing As Boolean)
                If Not Me.disposedValue Then
                    If disposing Then
                        StartWriteEvent.Close()
                        WriteCompleteEvent.Close()
                    End If
                End If
                Me.disposedValue = True
            End Sub

#Region " IDisposable Support "
            ' This code added by Visual Basic to correctly implement the disposable pattern.
            Public Sub Dispose() Implements IDisposable.Dispose
                ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
                Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub
#End Region

        End Class

    End Class

#Region "Private fields"
    Private _disposed As Boolean = False
    Private _listener As SimpleHttpListener
    Private _receiver As IMediaDataReceiver
    ''' <summary>
    ''' Guarded by _syncRoot. Dispose sets it to Nothing, which also tells GetHttpContextCallback to
    ''' stop adding processors.
    ''' </summary>
    Private _startedProcessors As New List(Of ClientProcessor)
    Private _url As String 'Read-only after SetReceiver call completes.
    Private _syncRoot As Object = New Object
#End Region

#Region "IMediaHost implementation"
    Public ReadOnly Property Url() As String Implements IMediaHost.Url
        Get
            Return _url
        End Get
    End Property

    Public Event FetcherBufferFull(ByVal sender As Object, ByVal e As EventArgs) Implements IMediaHost.FetcherBufferFull

#End Region

#Region "IMediaHost interface"
    ''' <summary>
    ''' The listener must be running before its endpoint is read, and _url is set last. A request
    ''' arriving before then is checked against _url in the callback.
    ''' </summary>
    Public Sub SetReceiver(ByVal receiver As IMediaDataReceiver) Implements IMediaHost.SetReceiver
        LoggingUtils.Enter(Log, "SetReceiver")

        _receiver = receiver

        Try
            _listener = New SimpleHttpListener
            _listener.Start()
            _listener.BeginGetContext(AddressOf GetHttpContextCallback, _listener)
        Catch ex As Exception
            Log.Error("Failed to create SimpleHttpListener.", ex)
            Throw
        End Try

        Dim ep As IPEndPoint = _listener.LocalEndPoint
        ' The random 32-hex-digit path lets the callback refuse requests for any other path.
        _url = String.Format("http://{0}:{1}/{2}", ep.Address, ep.Port, Guid.NewGuid.ToString("N"))
        Log.InfoFormat("SimpleHttpListener is set up, URL: {0}", _url)

        LoggingUtils.Exit(Log, "SetReceiver")
    End Sub
#End Region

#Region "PlayerComponentBase extension"
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not _disposed Then
            Log.Info("Disposing")
            _disposed = True

            If disposing Then
                'Dispose managed resources.
                Dim startedProcessors As List(Of ClientProcessor)
                ' The list is swapped out under the lock and disposed outside it. Each processor's
                ' Dispose raises Disposed, and OnClientProcessorDisposed takes the same lock.
                ' Because the field is now Nothing, that handler skips Remove, and the list is not
                ' changed during the For Each.
                SyncLock _syncRoot
                    startedProcessors = _startedProcessors
                    _startedProcessors = Nothing
                End SyncLock
                If Not startedProcessors Is Nothing Then
                    For Each Processor As ClientProcessor In startedProcessors
                        Processor.Dispose()
                    Next
                    startedProcessors.Clear()
                End If
                If Not _listener Is Nothing Then
                    _listener.Dispose()
                    _listener = Nothing
                End If
                _receiver = Nothing
            End If
        End If

        MyBase.Dispose(disposing)
    End Sub
#End Region

#Region "Helper methods"
    ''' <summary>
    ''' Writes each request header as "name: value" at debug level.
    ''' </summary>
    Private Shared Sub DumpHeaders(ByVal Log As ILog, ByVal collection As Specialized.NameValueCollection)
        Dim allKeys() As String = collection.AllKeys
        For Each key As String In allKeys
            Log.DebugFormat("    {0}: {1}", key, collection(key))
        Next
    End Sub

    ''' <summary>
    ''' Handles one accepted connection, then re-arms the listener for the next one.
    ''' </summary>
    Private Sub GetHttpContextCallback(ByVal ar As IAsyncResult)
        LoggingUtils.Enter(Log, "GetHttpContextCallback")

        Dim Listener As SimpleHttpListener = DirectCast(ar.AsyncState, SimpleHttpListener)

        Try
            Dim Context As SimpleHttpContext
            Try
                Context = Listener.EndGetContext(ar)

            Catch ex As ObjectDisposedException
                'The listener is closed.
                Log.Info("The listener is closed, exiting...")
                ' Leaving here still runs the outer Finally.
                Exit Sub

            Catch ex As Exception
                Log.Error("EndGetContext threw an exception.", ex)
                Throw
            End Try

            'Drop invalid url request.
            If Not _url.EndsWith(Context.RawUrl) Then
                Log.WarnFormat("Received an invalid URL, rejecting connection. URL: {0}", Context.RawUrl)
                With Context
                    .StatusCode = 404
                    .StatusDescription = "Not found"
                    .Close(Encoding.UTF8.GetBytes("Not found"))
                End With
                Exit Sub
            End If

            'Create a new processor for each request.
            Log.InfoFormat("Request received. Remote endpoint: {0}", Context.RemoteEndPoint)

            If Log.IsDebugEnabled Then
                Log.Debug("Request headers:")
                DumpHeaders(Log, Context.RequestHeaders)
            End If

            Try
                ' The constructor can throw UnservableRequestException after it has already sent a
                ' 400 or 416 response.
                Dim Processor As New ClientProcessor(_receiver, Context)
                AddHandler Processor.Disposed, AddressOf OnClientProcessorDisposed
                AddHandler Processor.FetcherBufferFull, AddressOf OnFetcherBufferFull
                Dim Added As Boolean = False
                SyncLock _syncRoot
                    If _startedProcessors IsNot Nothing Then
                        _startedProcessors.Add(Processor)
                        Added = True
                    End If
                End SyncLock
                ' If the host was disposed after the processor was built, the processor is
                ' disposed instead of started, so it never runs untracked.
                If Added Then
                    Processor.Start()
                Else
                    Processor.Dispose()
                End If

            Catch ex As UnservableRequestException
                Log.Warn("The request is unserviceable.", ex)
            Catch ex As Exception
                Log.Error("Exception while processing the request.", ex)
                Throw
            End Try

        Finally
            ' Re-arming in Finally keeps the listener accepting after a rejected or failed
            ' request, but not once the host is disposed.
            If Not _disposed Then
                Listener.BeginGetContext(AddressOf GetHttpContextCallback, Listener)
            End If

            LoggingUtils.Exit(Log, "GetHttpContextCallback")
        End Try
    End Sub
#End Region

#Region "Event handlers"
    ''' <summary>
    ''' Runs on whichever thread disposed the processor. Handlers are detached so that the host no
    ''' longer holds callbacks from finished processors.
    ''' </summary>
    Private Sub OnClientProcessorDisposed(ByVal sender As Object, ByVal e As EventArgs)
        LoggingUtils.Enter(Log, "OnClientProcessorDisposed")

        Dim Processor As ClientProcessor = DirectCast(sender, ClientProcessor)
        RemoveHandler Processor.Disposed, AddressOf OnClientProcessorDisposed
        RemoveHandler Processor.FetcherBufferFull, AddressOf OnFetcherBufferFull
        SyncLock _syncRoot
            If _startedProcessors IsNot Nothing Then
                Log.Debug("Removing disposed processor from list.")
                _startedProcessors.Remove(Processor)
            End If
        End SyncLock

        LoggingUtils.Exit(Log, "OnClientProcessorDisposed")
    End Sub

    ''' <summary>
    ''' Re-raises a processor's notification with the host as sender, so subscribers do not see the
    ''' private processor type.
    ''' </summary>
    Private Sub OnFetcherBufferFull(ByVal sender As Object, ByVal e As EventArgs)
        LoggingUtils.Enter(Log, "OnFetcherBufferFull")
        RaiseEvent FetcherBufferFull(Me, EventArgs.Empty)
        LoggingUtils.Exit(Log, "OnFetcherBufferFull")
    End Sub
#End Region


End Class
