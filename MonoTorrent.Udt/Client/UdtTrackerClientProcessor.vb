' Batches tracker requests for one server endpoint and sends them over one reused connection from
' a background worker thread. EnqueueRequest adds a request to a shared queue under its lock,
' signals an AutoResetEvent and starts the worker if none is running. The worker takes up to 30
' requests and writes them as length-prefixed records in a single write. It then decodes one
' bencoded dictionary reply per request, in the same order, and invokes each request's callback. A
' failure drops the connection and requeues unanswered requests, and repeated connect failures
' fail everything queued.
Imports MonoTorrent.BEncoding
Imports System.Threading
Imports System.IO

Namespace Client

	Public Class UdtTrackerClientProcessor
		Implements IDisposable

		''' <summary>
		''' Counted after each failure and compared with &gt;, so a batch gets four connect
		''' attempts, with a 5-second sleep after each of the first three failures.
		''' </summary>
		Private Const MAX_CONNECTION_RETRIES As Integer = 3
		Private Const PROCESS_THREAD_WAIT_PERIOD As Integer = 5000
		Private Const REQUEST_PER_BATCH As Integer = 30
		''' <summary>
		''' Once the queue holds more than this many requests, CheckOverflow fails all of them at
		''' once.
		''' </summary>
		Private Const REQUEST_QUEUE_LIMIT As Integer = 1000

		''' <summary>
		''' Shared by EnqueueRequest callers and the worker, and guarded by SyncLock on the queue
		''' itself. Dispose sets it to Nothing.
		''' </summary>
		Private _requestQueue As New Queue(Of UdtTrackerRequestState)
		Private _requestEnqueuedEvent As New AutoResetEvent(False)
		Private _endPoint As Net.IPEndPoint
		Private _threadLock As New Object
		''' <summary>
		''' The running worker or Nothing; assigned under _threadLock and cleared by the worker as
		''' it ends.
		''' </summary>
		Private _processThread As Thread

		''' <summary>
		''' The count test runs without the lock as a cheap pre-check. With 1001 queued requests,
		''' all 1001 get a RequestQueueOverflowedException callback and the queue ends empty.
		''' </summary>
		Private Shared Sub CheckOverflow(ByVal requestQueue As Queue(Of UdtTrackerRequestState))

			If requestQueue.Count <= REQUEST_QUEUE_LIMIT Then Return

			SyncLock requestQueue

				While requestQueue.Count > 0
					requestQueue.Dequeue.DoCallbackWithException(New RequestQueueOverflowedException)
				End While

			End SyncLock

		End Sub

		''' <summary>
		''' Moves requests in arrival order until the batch holds 30 or the shared queue is empty.
		''' </summary>
		Private Shared Sub FillRequestBatch(ByVal requestQueue As Queue(Of UdtTrackerRequestState), ByVal stateBatch As Queue(Of UdtTrackerRequestState))

			SyncLock requestQueue

				While stateBatch.Count < REQUEST_PER_BATCH AndAlso requestQueue.Count > 0
					stateBatch.Enqueue(requestQueue.Dequeue)
				End While

			End SyncLock

		End Sub

		Private Shared Sub CallbackWithException(ByVal requestQueue As Queue(Of UdtTrackerRequestState), ByVal ex As Exception)

			While requestQueue.Count > 0
				requestQueue.Dequeue.DoCallbackWithException(ex)
			End While

		End Sub

		''' <summary>
		''' outSocket is assigned before Connect so the caller can dispose the client if Connect
		''' throws.
		''' </summary>
		Private Sub TcpConnectAndGetStream(ByRef outSocket As IDisposable, ByRef socketStream As IO.Stream)

			Dim tcpClient = New Net.Sockets.TcpClient()
			outSocket = tcpClient

			tcpClient.NoDelay = True
			tcpClient.SendTimeout = 60 * 1000
			tcpClient.ReceiveTimeout = 60 * 1000

			tcpClient.Connect(_endPoint)

			socketStream = tcpClient.GetStream

		End Sub

		Private Sub UdtConnectAndGetStream(ByRef outSocket As IDisposable, ByRef socketStream As IO.Stream)

			Dim udtSocket = UdtSocketManager.CreateSocket
			outSocket = udtSocket

			udtSocket.Connect(_endPoint)

			socketStream = New BufferedNetworkStream(New Global.UDT.UDTStream(udtSocket), 16 * 1024)

		End Sub

		''' <summary>
		''' Writes one record: a 4-byte length, a flag byte (1 for scrape), then one key=value line
		''' per entry. The length is back-filled after the flush and counts the flag and text but
		''' not itself, so a flag plus 20 bytes of lines gives 21. Only the low four of the eight
		''' bytes from BitConverter.GetBytes(Long) are written. The direct BaseStream writes stay in
		''' order because the previous record's Flush left the writer's buffer empty.
		''' </summary>
		Private Shared Sub WriteRequestData(ByVal state As UdtTrackerRequestState, ByVal sw As IO.StreamWriter)

			Dim posStart = sw.BaseStream.Position

			sw.BaseStream.Write(New Byte() {0, 0, 0, 0}, 0, 4)
			sw.BaseStream.WriteByte(If(state.IsScrape, CByte(1), 0))

			For Each kvp In state.RequestData
				sw.WriteLine("{0}={1}", kvp.Key, kvp.Value)
			Next

			sw.Flush()
			sw.BaseStream.Seek(posStart, SeekOrigin.Begin)

			sw.BaseStream.Write(BitConverter.GetBytes(sw.BaseStream.Length - posStart - 4), 0, 4)
			sw.BaseStream.Seek(0, SeekOrigin.End)

		End Sub

		Private Sub ProcessThread(ByVal dummy As Object)

			Dim requestQueue = _requestQueue
			Dim requestEnqueuedEvent = _requestEnqueuedEvent

			Dim stateBatch = New Queue(Of UdtTrackerRequestState)(REQUEST_PER_BATCH)
			Dim connectionRetries = 0

			Dim connection As IDisposable = Nothing
			Dim socketStream As IO.Stream = Nothing

			Try

				While True

					' Retries are counted per batch, not over the thread's lifetime.
					connectionRetries = 0

					CheckOverflow(requestQueue)

					stateBatch.Clear()

					FillRequestBatch(requestQueue, stateBatch)

					' If the wait throws, as it does once Dispose has closed the event, the thread
					' ends.
					If stateBatch.Count = 0 Then
						Try
							requestEnqueuedEvent.WaitOne(PROCESS_THREAD_WAIT_PERIOD, True)
						Catch ex As Exception
							Return
						End Try

						' Monitor locks are reentrant, so FillRequestBatch can take this lock
						' again. If the queue is still empty the worker returns, and its Finally
						' block starts a new one if requests arrived afterwards.
						SyncLock requestQueue

							If requestQueue.Count > 0 Then
								FillRequestBatch(requestQueue, stateBatch)
							Else
								Return
							End If

						End SyncLock

					Else

						Try
							' Clears any signal left by the enqueues just taken, so the next idle
							' wait is not cut short.
							requestEnqueuedEvent.Reset()
						Catch ex As Exception
							Return
						End Try

					End If

					Try

						If connection Is Nothing Then
							While True
								Try
									TcpConnectAndGetStream(connection, socketStream)
									Exit While
								Catch ex As Exception

									If connection IsNot Nothing Then connection.Dispose()
									connection = Nothing
									connectionRetries += 1

									' Fails the batch and everything queued with the last connect
									' exception. The worker then exits.
									If connectionRetries > MAX_CONNECTION_RETRIES Then

										CallbackWithException(stateBatch, ex)

										SyncLock requestQueue
											CallbackWithException(requestQueue, ex)
											_processThread = Nothing
										End SyncLock

										Exit Sub

									Else

										Thread.Sleep(PROCESS_THREAD_WAIT_PERIOD)

									End If

								End Try
							End While
						End If

						' Builds all records in memory, reserving about 500 bytes per request, and
						' sends them in one write. Each loop dequeues and re-enqueues every
						' request, so the batch keeps its order.
						Using ms = New MemoryStream(500 * stateBatch.Count)

							Using sw = New StreamWriter(ms, New System.Text.UTF8Encoding(False))

								For i = 0 To stateBatch.Count - 1
									Dim state = stateBatch.Dequeue

									state.RequestData("clientVersion") = "2"

									WriteRequestData(state, sw)

									stateBatch.Enqueue(state)

								Next

								ms.WriteTo(socketStream)

								socketStream.Flush()

								' Replies are read in request order, one bencoded dictionary each,
								' with a new adapter per reply over the shared stream.
								For i = 0 To stateBatch.Count - 1

									Using adaptor = New BEncodingCompatibleStreamAdapter(socketStream)

										Dim state = stateBatch.Dequeue

										Try
											state.Response = BEncodedValue.Decode(Of BEncodedDictionary)(adaptor)
										Catch ex As Exception
											' The unanswered request goes back into the batch
											' before rethrowing, so the outer handler requeues it
											' with those not yet read. Answered requests have
											' already left the batch.
											stateBatch.Enqueue(state)
											Throw
										End Try

										Try
											state.DoCallback()
										Catch ex As Exception
										End Try

									End Using

								Next

							End Using

						End Using

					Catch ex As Exception

						If socketStream IsNot Nothing Then socketStream.Close()
						socketStream = Nothing

						' close and dispose of the socket so that we fully disconnect
						If connection IsNot Nothing Then connection.Dispose()
						connection = Nothing

						' Returned requests go behind anything enqueued meanwhile and are retried
						' on a new connection.
						SyncLock requestQueue

							' return all requests in the stateBatch to the main queue
							While stateBatch.Count > 0
								requestQueue.Enqueue(stateBatch.Dequeue)
							End While

						End SyncLock

					End Try

				End While

			Finally

				' Clearing the field first lets StartThreadIfNecessary start a replacement when
				' requests arrived while this worker still looked alive.
				_processThread = Nothing
				StartThreadIfNecessary()

				If socketStream IsNot Nothing Then socketStream.Close()
				socketStream = Nothing

				If connection IsNot Nothing Then connection.Dispose()
				connection = Nothing

			End Try

		End Sub

		''' <summary>
		''' The event is set after the enqueue so a woken worker finds the request.
		''' </summary>
		Public Sub EnqueueRequest(ByVal request As UdtTrackerRequestState)

			If disposedValue Then
				Throw New ObjectDisposedException( _
					Me.GetType.Name)
			End If

			SyncLock _requestQueue
				_requestQueue.Enqueue(request)
			End SyncLock

			_requestEnqueuedEvent.Set()
			StartThreadIfNecessary()

		End Sub

		''' <summary>
		''' Double-checked start: the lock-free test skips a live worker, and the re-test under
		''' _threadLock stops two callers from both starting one. Nothing starts when the queue is
		''' Nothing after Dispose or is empty.
		''' </summary>
		Private Sub StartThreadIfNecessary()

			Dim thread = _processThread

			If thread Is Nothing OrElse Not thread.IsAlive Then

				Dim requestQueue = _requestQueue
				If requestQueue Is Nothing Then Return

				SyncLock requestQueue
					If requestQueue.Count = 0 Then Return
				End SyncLock

				SyncLock _threadLock
					thread = _processThread
					If thread Is Nothing OrElse Not thread.IsAlive Then

						thread = New Thread(AddressOf Me.ProcessThread)
						thread.Name = "UdtTrackerClientProcessor: " & _endPoint.ToString
						thread.IsBackground = True
						thread.Start()

						_processThread = thread

					End If
				End SyncLock

			End If

		End Sub

		Public Sub New(ByVal serverEndPoint As Net.IPEndPoint)
			_endPoint = serverEndPoint
		End Sub

		Private disposedValue As Boolean = False        ' To detect redundant calls

		' IDisposable
		Protected Overridable Sub Dispose(ByVal disposing As Boolean)
			' Pending requests are discarded without callbacks. Setting the event before closing
			' it wakes an idle worker, which then finds its queue empty and exits.
			If Not Me.disposedValue Then
				Me.disposedValue = True
				If disposing Then

					SyncLock _requestQueue
						_requestQueue.Clear()
					End SyncLock

					_requestQueue = Nothing

					_requestEnqueuedEvent.Set()
					_requestEnqueuedEvent.Close()

					_requestEnqueuedEvent = Nothing

				End If

			End If
		End Sub

		' This code added by Visual Basic to correctly implement the disposable pattern.
		Public Sub Dispose() Implements IDisposable.Dispose
			' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
			Dispose(True)
			GC.SuppressFinalize(Me)
		End Sub
	End Class

	''' <summary>
	''' The worker fills Response on success or Exception on failure, then invokes Callback with
	''' this state. State is passed through untouched.
	''' </summary>
	Public Class UdtTrackerRequestState
		Public Callback As Action(Of UdtTrackerRequestState)
		Public RequestData As New Dictionary(Of String, String)(20, StringComparer.InvariantCultureIgnoreCase)
		Public IsScrape As Boolean
		Public State As Object

		Public Response As BEncodedDictionary
		Public Exception As Exception
		''' <summary>
		''' Exceptions thrown by the callback are swallowed.
		''' </summary>
		Friend Sub DoCallback()
			Try
				Callback(Me)
			Catch ex As Exception
			End Try
		End Sub
		Friend Sub DoCallbackWithException(ByVal ex As Exception)
			Exception = ex
			DoCallback()
		End Sub
	End Class

End Namespace
