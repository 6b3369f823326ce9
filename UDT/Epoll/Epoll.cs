/*
 * Runs one background thread that polls a native epoll set of UDT sockets and completes queued
 * asynchronous read and write requests when their sockets become ready or their timeouts pass.
 * Other threads hand work over through two locked staging lists: AddRequest queues requests and
 * RemoveSocket queues socket handles to drop. The polling thread drains both lists at the start of
 * each loop pass, then sizes its event buffer, waits on the epoll set, merges read and write
 * readiness per socket, and removes each request whose callback completes or whose timeout
 * expires. Dispose stops the loop, fails whatever is left with ObjectDisposedException and
 * releases the epoll set.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using UDT.AsyncBackEnd;

namespace UDT.Epoll
{
    internal class Epoll : IAsyncBackEnd
    {
        /// <summary>
        /// Milliseconds Dispose waits for the polling thread to exit before it throws
        /// TimeoutException.
        /// </summary>
        const int DISPOSE_WAIT = 10 * 1000;
        /// <summary>
        /// Number of loop passes the event buffer must stay oversized before it is shrunk; reset
        /// whenever the buffer is reallocated.
        /// </summary>
        const int BUFFER_PROBE_COUNTER_FULL = 1000;
        /// <summary>
        /// Smallest length of the event buffer, and its initial length.
        /// </summary>
        const int MIN_BUFFER_SIZE = 4;

        /// <summary>
        /// Set by Dispose; the polling loop checks it once per pass, so the thread ends after
        /// finishing its current pass.
        /// </summary>
        bool _terminateSignal = false;
        Thread _thread = null;

        /// <summary>
        /// Active requests, used by the polling thread and by Dispose once that thread has exited.
        /// </summary>
        List<AsyncRequest> _requests = new List<AsyncRequest>();
        List<AsyncRequest> _pendingAddRequests = new List<AsyncRequest>();
        List<int> _pendingRemoveSockets = new List<int>();
        /// <summary>
        /// Native epoll set id from EpollApi.Create; a negative value from Create means failure.
        /// </summary>
        int _epollId = 0;

        bool _disposed = false;

        public Epoll()
        {
            _epollId = EpollApi.Create();
            // On failure no thread is started.
            if (_epollId < 0) throw new UDTSocketException();

            // A background thread, so it does not keep the process alive on its own.
            _thread = new Thread(EpollThread) { Name = "UDT Epoll thread", IsBackground = true };
            _thread.Start();
        }
        
        /// <summary>
        /// Lets callers tell whether they are running on the polling thread, for example inside a
        /// callback it invokes synchronously.
        /// </summary>
        public bool IsInPollingThread()
        {
            return Thread.CurrentThread.ManagedThreadId == _thread.ManagedThreadId;
        }

        /// <summary>
        /// Collects the ids of matching requests first, then removes every request carrying one of
        /// those ids, and returns how many matched. The predicate runs once per request, so it may
        /// invoke callbacks as a side effect. Example: five requests of which two match leaves
        /// three and returns 2.
        /// </summary>
        int RemoveRequests(Predicate<AsyncRequest> match)
        {
            if (match == null) throw new ArgumentNullException("match", "match is null.");
            if (_requests.Count == 0) return 0;

            var removeRequestIds = new List<int>();
            for (int i = 0; i < _requests.Count; i++)
            {
                var req = _requests[i];
                if (match(req)) removeRequestIds.Add(req.RequestId);
            }

            if (removeRequestIds.Count > 0) _requests.RemoveAll(req => removeRequestIds.Contains(req.RequestId));
            return removeRequestIds.Count;
        }

        public void AddRequest(AsyncRequest req)
        {
            lock (_pendingAddRequests)
            {
                _pendingAddRequests.Add(req);
                // Interrupting a thread blocked in Thread.Sleep wakes it at once, so the new
                // request is picked up without waiting out a full sleep; the
                // ThreadInterruptedException is swallowed inside the loop.
                if (_thread.ThreadState == ThreadState.WaitSleepJoin) _thread.Interrupt();
            }
        }

        /// <summary>
        /// Only queues the handle without waking the thread, so the removal takes effect on the
        /// next loop pass.
        /// </summary>
        public void RemoveSocket(int handle)
        {
            lock (_pendingRemoveSockets)
            {
                _pendingRemoveSockets.Add(handle);
            }
        }

        /// <summary>
        /// Adds the socket to the epoll set from the caller's thread and marks it, so
        /// AddPendingRequests does not add it a second time.
        /// </summary>
        public void RegisterSocket(UDTSocket socket)
        {
            if (socket == null) throw new ArgumentNullException("socket", "socket is null.");
            if (EpollApi.Add(_epollId, socket.Handle) < 0) throw new UDTSocketException();
            socket.EpollRegistered = true;
        }

        void AddPendingRequests()
        {
            // Count is read outside the lock as an early-out; a request added just after is picked
            // up on the next pass.
            if (_pendingAddRequests.Count > 0)
            {
                lock (_pendingAddRequests)
                {
                    foreach (var req in _pendingAddRequests)
                    {
                        // A socket not yet registered is added to the epoll set the first time a
                        // request for it arrives.
                        if (!req.Socket.EpollRegistered)
                        {
                            if (EpollApi.Add(_epollId, req.Socket.Handle) < 0)
                            {
                                // If registration fails, the request is failed and never enters
                                // the active list.
                                req.InvokeCallbackAsync(AsyncNotificationType.Error, new UDTSocketException());
                                continue;
                            }
                            else
                            {
                                req.Socket.EpollRegistered = true;
                            }
                        }

                        _requests.Add(req);
                    }

                    _pendingAddRequests.Clear();
                }
            }
        }

        /// <summary>
        /// Drops each queued handle from the epoll set, then fails with ENOCONN and removes every
        /// active request whose SocketId is among them. The result of EpollApi.Remove is not
        /// checked.
        /// </summary>
        void RemovePendingSockets()
        {
            if (_pendingRemoveSockets.Count > 0)
            {
                lock (_pendingRemoveSockets)
                {
                    foreach (var socket in _pendingRemoveSockets)
                    {
                        EpollApi.Remove(_epollId, socket);
                    }

                    RemoveRequests(r =>
                    {
                        bool m = _pendingRemoveSockets.Contains(r.SocketId);
                        if (m) r.InvokeCallbackAsync(AsyncNotificationType.Error,
                            new UDTSocketException(UDTErrorCode.ENOCONN, "Connection is closed."));
                        return m;
                    });
                    _pendingRemoveSockets.Clear();
                }
            }
        }

        void EpollThread(object state)
        {
            try
            {
                int[] eventBuffer = new int[MIN_BUFFER_SIZE];
                int bufferProbeCounter = BUFFER_PROBE_COUNTER_FULL;
                var resultSet = new Dictionary<int, AsyncNotificationType>(MIN_BUFFER_SIZE);
                while (!_terminateSignal)
                {
                    try
                    {
                        // Adds run before removals, so a request queued in the same pass as its
                        // socket's removal is already active and is failed here too.
                        AddPendingRequests();
                        RemovePendingSockets();

                        if (_requests.Count > 0)
                        {
                            // Grows to three ints per request when the buffer holds fewer than two
                            // per request: 5 requests with length 4 gives 4 < 10, so the new
                            // length is 15. A larger buffer shrinks after 1000 passes to max(4,
                            // requests*3, length/2): length 60 with 5 requests gives max(4, 15,
                            // 30) = 30.
                            if (eventBuffer.Length < _requests.Count * 2)
                            {
                                eventBuffer = new int[Math.Max(MIN_BUFFER_SIZE, _requests.Count * 3)];
                                resultSet = new Dictionary<int, AsyncNotificationType>(eventBuffer.Length);
                                bufferProbeCounter = BUFFER_PROBE_COUNTER_FULL;
                            }
                            else if (eventBuffer.Length > MIN_BUFFER_SIZE)
                            {
                                bufferProbeCounter--;
                                if (bufferProbeCounter <= 0)
                                {
                                    int newBufferSize = Math.Max(MIN_BUFFER_SIZE,
                                        Math.Max(_requests.Count * 3, eventBuffer.Length / 2));
                                    if (newBufferSize < eventBuffer.Length)
                                    {
                                        eventBuffer = new int[newBufferSize];
                                        resultSet = new Dictionary<int, AsyncNotificationType>(eventBuffer.Length);
                                    }
                                    bufferProbeCounter = BUFFER_PROBE_COUNTER_FULL;
                                }
                            }

                            // Pinned so the native wait can write into the array through a raw
                            // pointer; the pin is freed in finally even if Wait throws.
                            var eventBufferPin = GCHandle.Alloc(eventBuffer, GCHandleType.Pinned);
                            int fdsLen, readReady, writeReady;
                            try
                            {
                                // The code reads the buffer as readReady read-ready socket ids
                                // followed by writeReady write-ready ids, with fdsLen as the
                                // total.
                                fdsLen = EpollApi.Wait(_epollId, eventBufferPin.AddrOfPinnedObject(), eventBuffer.Length,
                                    out readReady, out writeReady, UdtGlobalSettings.EpollWaitMilliseconds);
                            }
                            finally
                            {
                                eventBufferPin.Free();
                            }

                            // Nothing ready within the wait period; timeouts are still checked below.
                            if (fdsLen == 0) readReady = writeReady = 0;

                            Exception waitError = null;
                            // -2 is reported as ArgumentException, any other negative result as
                            // UDTSocketException.
                            if (fdsLen == -2)
                            {
                                waitError = new ArgumentException();
                            }
                            else if (fdsLen < 0)
                            {
                                waitError = new UDTSocketException();
                            }
                            else if (fdsLen > eventBuffer.Length)
                            {
                                // More sockets were ready than the buffer holds, so it is
                                // reallocated to twice that count and the wait is repeated next
                                // pass without processing anything.
                                eventBuffer = new int[fdsLen * 2];
                                resultSet = new Dictionary<int, AsyncNotificationType>(eventBuffer.Length);
                                bufferProbeCounter = BUFFER_PROBE_COUNTER_FULL;
                                continue;
                            }

                            if (waitError != null)
                            {
                                // A wait error fails every active request and empties the list;
                                // the loop itself keeps running.
                                foreach (var request in _requests)
                                {
                                    request.InvokeCallbackAsync(AsyncNotificationType.Error, waitError);
                                }
                                _requests.Clear();
                            }
                            else if (readReady + writeReady != fdsLen)
                            {
                                // When the counts disagree the pass is skipped, including timeout
                                // checks.
                                continue;
                            }
                            else
                            {
                                // Merges both halves per socket: a socket id found in both the
                                // read and the write part ends with Read | Write.
                                resultSet.Clear();
                                for (int i = 0; i < readReady; i++)
                                {
                                    resultSet[eventBuffer[i]] = AsyncNotificationType.Read;
                                }
                                for (int i = 0; i < writeReady; i++)
                                {
                                    int readIndx = readReady + i;
                                    int socketId = eventBuffer[readIndx];
                                    if (resultSet.ContainsKey(socketId))
                                    {
                                        resultSet[socketId] = resultSet[socketId] | AsyncNotificationType.Write;
                                    }
                                    else
                                    {
                                        resultSet[socketId] = AsyncNotificationType.Write;
                                    }
                                }

                                // A request whose socket has no event matching its Type stays
                                // queued unless its Type is exactly Read or Write and the matching
                                // socket timeout, if positive, has passed since RequestTime.
                                // Example: ReceiveTimeOut 500 and no read event 600 ms after the
                                // request gives TimeoutException. A ready request runs its
                                // callback synchronously on this thread and is removed only if the
                                // callback returns true.
                                var processedRequests = RemoveRequests(req =>
                                {
                                    AsyncNotificationType eventReady;
                                    if (!resultSet.TryGetValue(req.SocketId, out eventReady) ||
                                        (req.Type & eventReady) == 0)
                                    {
                                        if ((req.Type == AsyncNotificationType.Read && req.Socket.ReceiveTimeOut > 0 &&
                                             req.RequestTime.AddMilliseconds(req.Socket.ReceiveTimeOut) < DateTime.Now) ||
                                            (req.Type == AsyncNotificationType.Write && req.Socket.SendTimeOut > 0 &&
                                             req.RequestTime.AddMilliseconds(req.Socket.SendTimeOut) < DateTime.Now))
                                        {
                                            req.InvokeCallbackAsync(AsyncNotificationType.Error, new TimeoutException());
                                            return true;
                                        }

                                        return false;
                                    }
                                    return req.InvokeCallbackSync(eventReady, null);
                                });

                                if (processedRequests == 0)
                                {
                                    // When no request completed, sleeps one wait period so passes
                                    // with ready sockets but no finished requests do not repeat
                                    // back to back.
                                    Thread.Sleep(UdtGlobalSettings.EpollWaitMilliseconds);
                                }
                            }
                        }
                        else
                        {
                            // Nothing to wait for; AddRequest interrupts this sleep.
                            Thread.Sleep(UdtGlobalSettings.EpollWaitMilliseconds);
                        }
                    }
                    catch (ThreadInterruptedException) { }
                }
            }
            catch (Exception) { throw; }
        }

        /// <summary>
        /// The finalizer only releases the epoll set; the thread and request lists are left alone.
        /// </summary>
        ~Epoll()
        {
            Dispose(false);
        }

        /// <summary>
        /// Marks the object disposed first, so repeated calls do nothing. With disposing, it
        /// signals the thread and waits up to DISPOSE_WAIT; if the thread does not exit,
        /// TimeoutException is thrown and the remaining steps do not run.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                _disposed = true;
                if (disposing)
                {
                    _terminateSignal = true;
                    if (!_thread.Join(DISPOSE_WAIT))
                    {
                        throw new TimeoutException("Epoll thread does not exit");
                    }

                    // Requests still staged or active are failed once the thread has exited.
                    foreach (var rem in _pendingAddRequests)
                    {
                        rem.InvokeCallbackAsync(AsyncNotificationType.Error,
                            new ObjectDisposedException(GetType().Name));
                    }
                    _pendingAddRequests.Clear();

                    foreach (var rem in _requests)
                    {
                        rem.InvokeCallbackAsync(AsyncNotificationType.Error,
                            new ObjectDisposedException(GetType().Name));
                    }
                    _requests.Clear();

                    _pendingRemoveSockets.Clear();
                    _thread = null;
                }

                // Runs on both the Dispose and finalizer paths.
                EpollApi.Release(_epollId);
                _epollId = 0;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

    }
}
