/*
 * Attaches a pooled per-socket state to each registered socket and hands async requests to it.
 * RegisterSocket must run first, storing the state on the socket so AddRequest can find it; the
 * state's socket-destroyed event then sends it back to the shared stack.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using UDT.AsyncBackEnd;
using System.Security;

namespace UDT.EventNotification
{
    internal class EventNotificationBackEnd : IAsyncBackEnd, IDisposable
    {
        /// <summary>
        /// Capacity is MAX_STATES_IN_POOL plus some slack, so pushes up to the cap need no growth.
        /// </summary>
        private Stack<EventNotificationBackEndState> _statePool = new Stack<EventNotificationBackEndState>(MAX_STATES_IN_POOL + 5);
        private const int MAX_STATES_IN_POOL = 100;
        
        private EventNotificationBackEndState GetOrCreateState()
        {
            EventNotificationBackEndState state;
            // The unlocked count check skips the lock when the pool looks empty; the count is read
            // again under the lock because another thread may have popped the last item.
            if (_statePool.Count > 0)
            {
                lock (_statePool)
                {
                    if (_statePool.Count > 0)
                        return _statePool.Pop();
                }
            }
            
            state = new EventNotificationBackEndState();
            // The return-to-pool handler is attached only at creation, so recycled states keep it
            // across reuse.
            state.AssociatedSocketDestroyed += (sender, e) => ReturnStateToPool((EventNotificationBackEndState)sender);
            return state;
        }


        public bool IsInPollingThread()
        {
            // no-op
            return false;
        }

        public void AddRequest(AsyncRequest req)
        {
            if (req == null)
            {
                throw new ArgumentNullException("req", "req is null.");
            }

            if (req.Socket == null)
            {
                throw new ArgumentException("Invalid request.", "req");
            }

            var state = req.Socket.InternalState as EventNotificationBackEndState;
            if(state == null)
            {
                throw new InvalidOperationException("The socket is not registered.");
            }

            state.RegisterRequest(req);
        }

        public void RemoveSocket(int handle)
        {
            // no-op
            return;
        }

        public void RegisterSocket(UDTSocket socket)
        {
            if (socket == null)
            {
                throw new ArgumentNullException("socket", "socket is null.");
            }

            // Sockets that already hold a state are left unchanged.
            if((socket.InternalState as EventNotificationBackEndState) != null)
            {
                return;
            }
            
            var state = GetOrCreateState();
            // A non-null result means another state was already stored, so the new one goes back
            // to the pool unused.
            if (socket.InterlockedCompareSetInternalState(state, null) != null)
            {
                ReturnStateToPool(state);
                return;
            }

            state.AssociateSocket(socket);
            socket.EpollRegistered = true;
        }

        public void ReturnStateToPool(EventNotificationBackEndState state)
        {
            if(state == null)
            {
                throw new ArgumentNullException("state", "state is null.");
            }

            // Once 100 states are pooled, further returned states are disposed instead of kept.
            if (_statePool.Count < MAX_STATES_IN_POOL)
            {
                lock (_statePool)
                {
                    _statePool.Push(state);
                    return;
                }
            }

            state.Dispose();   
        }

        public void Dispose()
        {
        }
    }
}
