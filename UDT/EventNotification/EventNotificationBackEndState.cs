/*
 * Binds one UDT socket to three manual-reset events (read, write, close) through the native
 * event-notification API and completes asynchronous requests by waiting on those events from the
 * thread pool. RegisterRequest completes a request at once if its event is already set; otherwise
 * it registers a one-shot wait per requested direction, bounded by the socket's receive or send
 * timeout. Whichever wait fires first claims the request by swapping its State to null, so the
 * request is reported once, by that wait or by UnassociateSocket. When the close event fires, the
 * state detaches, fails outstanding requests and raises AssociatedSocketDestroyed with the old
 * socket id.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using UDT.AsyncBackEnd;

namespace UDT.EventNotification
{
    internal class EventNotificationBackEndState : IDisposable
    {
        /// <summary>
        /// Manual-reset, so a signaled event stays set for every waiter and for the zero-timeout
        /// probes in RegisterRequest.
        /// </summary>
        EventWaitHandle _readEvent, _writeEvent, _closeEvent;
        /// <summary>
        /// One-shot wait on the close event, created by AssociateSocket.
        /// </summary>
        RegisteredWaitHandle _closeEventReg = null;
        public event EventHandler<AssociatedSocketDestroyedEventArgs> AssociatedSocketDestroyed;

        bool _disposed = false;

        public EventNotificationBackEndState()
        {
            _readEvent = new ManualResetEvent(false);
            _writeEvent = new ManualResetEvent(false);
            _closeEvent = new ManualResetEvent(false);
            SocketId = UDTSocket.UDT_INVALID_SOCK;
        }

        public int SocketId { get; private set; }
        public UDTSocket Socket { get; private set; }

        /// <summary>
        /// Also serves as the lock guarding the association fields.
        /// </summary>
        List<AsyncRequest> _requests = new List<AsyncRequest>();

        /// <summary>
        /// Fails all pending requests with ObjectDisposedException, once each, as their waits are
        /// unregistered, and detaches the events by passing invalid handles.
        /// </summary>
        public void UnassociateSocket()
        {
            lock (_requests)
            {
                if (_closeEventReg != null)
                {
                    _closeEventReg.Unregister(null);
                    _closeEventReg = null;
                }
                foreach (var req in _requests)
                {
                    // A wait that fired already has claimed the request and reports it itself.
                    var handles = (List<RegisteredWaitHandle>)req.State;
                    if (!req.InterlockedCompareSetState(null, handles)) continue;
                    foreach (var registeredWaitHandle in handles) registeredWaitHandle.Unregister(null);
                    req.InvokeCallbackAsync(AsyncNotificationType.Error,
                        new ObjectDisposedException(typeof(UDTSocket).Name));
                }
                _requests.Clear();
                // The native detach runs only while associated; clearing SocketId lets
                // AssociateSocket accept another socket.
                if (SocketId != UDTSocket.UDT_INVALID_SOCK)
                {
                    EventNotificationBackEndApi.AssocEvent(SocketId, EventNotificationBackEndApi.INVALID_HANDLE_VALUE,
                        EventNotificationBackEndApi.INVALID_HANDLE_VALUE,
                        EventNotificationBackEndApi.INVALID_HANDLE_VALUE);
                    SocketId = UDTSocket.UDT_INVALID_SOCK;
                    Socket = null;
                }
            }
        }

        /// <summary>
        /// Rejects a null socket, a disposed state, a socket with an invalid handle, or a state
        /// already associated.
        /// </summary>
        public void AssociateSocket(UDTSocket s)
        {
            if (s == null) throw new ArgumentNullException("s", "s is null.");
            if (_disposed) throw new ObjectDisposedException(GetType().Name);
            if (s.Handle == UDTSocket.UDT_INVALID_SOCK) throw new ArgumentException("The socket is disposed.", "s");

            lock (_requests)
            {
                if (SocketId != UDTSocket.UDT_INVALID_SOCK)
                    throw new InvalidOperationException("This state have already been associated with another socket.");
                // Passes the raw event handles to native code; on error the state remains
                // unassociated.
                if (EventNotificationBackEndApi.AssocEvent(s.Handle, _readEvent.SafeWaitHandle.DangerousGetHandle(),
                    _writeEvent.SafeWaitHandle.DangerousGetHandle(), _closeEvent.SafeWaitHandle.DangerousGetHandle()) ==
                    UDTSocket.UDT_ERROR) throw new UDTSocketException();

                SocketId = s.Handle;
                Socket = s;
                // Registered to run once, so OnClose fires a single time per association.
                _closeEventReg = ThreadPool.RegisterWaitForSingleObject(_closeEvent, OnClose, null, Timeout.Infinite, true);
            }
        }

        /// <summary>
        /// A request whose SocketId differs belongs to an earlier association or to none.
        /// </summary>
        bool IsDisposedRequest(AsyncRequest req)
        {
            return _disposed || req.SocketId != this.SocketId;
        }

        /// <summary>
        /// Probes the requested events with zero timeouts outside the lock; if one is set and the
        /// callback returns true, nothing is registered.
        /// </summary>
        public void RegisterRequest(AsyncRequest req)
        {
            var eventsReady = AsyncNotificationType.None;
            if ((req.Type & AsyncNotificationType.Read) == AsyncNotificationType.Read
                && _readEvent.WaitOne(0, false)) eventsReady |= AsyncNotificationType.Read;
            if ((req.Type & AsyncNotificationType.Write) == AsyncNotificationType.Write
                && _writeEvent.WaitOne(0, false)) eventsReady |= AsyncNotificationType.Write;
            if (eventsReady != AsyncNotificationType.None && req.InvokeCallbackSync(eventsReady, null)) return;

            lock (_requests)
            {
                if (IsDisposedRequest(req))
                {
                    req.InvokeCallbackAsync(AsyncNotificationType.Error,
                        new ObjectDisposedException(typeof(UDTSocket).Name));
                    return;
                }

                _requests.Add(req);
                var handles = new List<RegisteredWaitHandle>(2);
                // State holds the wait handles, so a firing wait or UnassociateSocket can claim
                // the request by swapping State to null.
                req.State = handles;
                if ((req.Type & AsyncNotificationType.Read) == AsyncNotificationType.Read)
                    handles.Add(ThreadPool.RegisterWaitForSingleObject(_readEvent,
                        (state, isTimeout) => ProcessRequest(AsyncNotificationType.Read, isTimeout, req, handles), null,
                        Socket.ReceiveTimeOut > 0 ? Socket.ReceiveTimeOut : Timeout.Infinite, true));
                if ((req.Type & AsyncNotificationType.Write) == AsyncNotificationType.Write)
                    handles.Add(ThreadPool.RegisterWaitForSingleObject(_writeEvent,
                        (state, isTimeout) => ProcessRequest(AsyncNotificationType.Write, isTimeout, req, handles), null,
                        Socket.SendTimeOut > 0 ? Socket.SendTimeOut : Timeout.Infinite, true));
            }
        }

        /// <summary>
        /// Unregisters every wait for the request, then claims it; a wait that loses the claim
        /// returns silently. A timeout fails the request, and a callback returning false registers
        /// it again from the start, which repeats the ready-event probe.
        /// </summary>
        void ProcessRequest(AsyncNotificationType asyncNotificationType, bool isTimeout,
            AsyncRequest req, List<RegisteredWaitHandle> handles)
        {
            foreach (var registeredWaitHandle in handles)
            {
                registeredWaitHandle.Unregister(null);
            }
            if (!req.InterlockedCompareSetState(null, handles))
                return;
            lock (_requests)
            {
                if (IsDisposedRequest(req))
                {
                    req.InvokeCallbackAsync(AsyncNotificationType.Error,
                        new ObjectDisposedException(typeof(UDTSocket).Name));
                    return;
                }
                _requests.Remove(req);
            }
            if (isTimeout)
            {
                req.InvokeCallbackAsync(AsyncNotificationType.Error, new TimeoutException());
                return;
            }
            if (!req.InvokeCallbackSync(asyncNotificationType, null))
                RegisterRequest(req);
        }

        /// <summary>
        /// Captures the id for the event args, then clears SocketId first so UnassociateSocket
        /// skips the native detach on this path.
        /// </summary>
        void OnClose(object state, bool isTimeout)
        {
            var e = new AssociatedSocketDestroyedEventArgs(this.SocketId);
            Socket = null;
            SocketId = UDTSocket.UDT_INVALID_SOCK;
            UnassociateSocket();
            if (AssociatedSocketDestroyed != null) AssociatedSocketDestroyed(this, e);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// UnassociateSocket runs on both paths; the events are closed only when disposing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (_disposed) return;
            UnassociateSocket();
            if (disposing)
            {
                _readEvent.Close();
                _writeEvent.Close();
                _closeEvent.Close();
            }
            _disposed = true;
        }
    }
}
