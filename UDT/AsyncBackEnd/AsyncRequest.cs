/*
 * Represents one pending asynchronous operation on a UDT socket. The constructor checks the socket
 * and callback, keeps the socket handle as it was at that moment, and stamps a request id unique
 * within the process plus a creation time. Equality and hashing depend only on RequestId, so
 * requests work as keys in sets or dictionaries. State can be swapped atomically by
 * compare-exchange, so only one of several competing threads moves it from a given value. The
 * callback runs either inline, with its exceptions swallowed, or through the delegate's
 * asynchronous invoke.
 */
using System;
using System.Threading;

namespace UDT.AsyncBackEnd
{
    internal class AsyncRequest : IEquatable<AsyncRequest>
    {
        private object _State;

        public int SocketId { get; private set; }
        public AsyncNotificationType Type { get; private set; }
        public UDTSocket Socket { get; private set; }
        public UdtAsyncCallback Callback { get; private set; }
        public int RequestId { get; private set; }
        public DateTime RequestTime { get; private set; }
        public object State {
            get { return _State; }
            set { _State = value; }
        }

        private static int _requestCounter;

        public override bool Equals(object obj)
        {
            if (!(obj is AsyncRequest))
            {
                return false;
            }

            AsyncRequest request = (AsyncRequest)obj;
            return this.Equals(request);
        }

        public override int GetHashCode()
        {
            return this.RequestId.GetHashCode();
        }

        /// <summary>
        /// Returns true only when _State still referenced comparand and was replaced by newState;
        /// otherwise _State is left unchanged.
        /// </summary>
        public bool InterlockedCompareSetState(object newState, object comparand) {
            return object.ReferenceEquals(Interlocked.CompareExchange(ref this._State, newState, comparand), comparand);
        }

        public bool InvokeCallbackSync(AsyncNotificationType type, Exception ex)
        {
            try
            {
                return Callback.Invoke(this, type, ex);
            } catch(Exception)
            {
                // A throwing callback yields true, the same result as a callback that returns
                // true.
                return true; // User callback exception.
            }
            
        }

        public void InvokeCallbackAsync(AsyncNotificationType type, Exception ex)
        {
            // The completion lambda gets the delegate back from AsyncState and calls EndInvoke to
            // end the asynchronous call.
            Callback.BeginInvoke(this, type, ex, ar => { ((UdtAsyncCallback)ar.AsyncState).EndInvoke(ar); }, Callback);
        }

        public AsyncRequest(AsyncNotificationType type, UDTSocket socket, UdtAsyncCallback callback)
        {
            if (socket == null)
            {
                throw new ArgumentNullException("socket", "socket is null.");
            }

            // A negative Handle is taken to mean the socket is disposed.
            if (socket.Handle < 0)
            {
                throw new ArgumentException("The socket is disposed.", "socket");
            }

            if (callback == null)
            {
                throw new ArgumentNullException("callback", "callback is null.");
            }

            this.Type = type;
            this.Socket = socket;
            this.SocketId = socket.Handle;
            this.Callback = callback;
            // The counter starts at zero, so the first request gets id 1, and each concurrent
            // constructor gets a distinct id.
            this.RequestId = Interlocked.Increment(ref AsyncRequest._requestCounter);
            this.RequestTime = DateTime.Now;
        }

        public override string ToString()
        {
            return string.Format("Request {0} ({1}, {2})", this.RequestId, this.SocketId, this.Type);
        }

        public bool Equals(AsyncRequest other)
        {
            // Null yields false.
            return !object.ReferenceEquals(other, null) && this.RequestId == other.RequestId;
        }
    }
}
