namespace UDT
{
    /// <summary>
    /// The global settings of UDTSocket and its stack.
    /// </summary>
    public static class UdtGlobalSettings
    {
        /// <summary>
        /// Specify whether UdtSocket use EventNotification instead of epoll to handle the AsyncBeginXXX and asynchronous exception.
        /// </summary>
        public static bool UseEventNotification
        {
            // Each assignment disposes the current back end before building a new one, so only one
            // back end is live at a time.
            set
            {
                // Dispose Current AsyncBackend.
                if (UDTSocket.AsyncBackEnd != null)
                {
                    UDTSocket.AsyncBackEnd.Dispose();
                }

                if (value)
                {
                    UDTSocket.AsyncBackEnd = new EventNotification.EventNotificationBackEnd();
                }
                else
                {
                    UDTSocket.AsyncBackEnd = new Epoll.Epoll();
                }
            }
        }

        /// <summary>
        /// False means callbacks run on the back end's processing thread, so a slow callback delays
        /// other notifications.
        /// </summary>
        private static bool _completionCallbackInThreadPool = false;

        /// <summary>
        /// Specifies whether user's callback will be invoke in a independent thread from thread pool.
        /// Default is false, callback will be invoked in the epoll processing thread.
        /// </summary>
        public static bool CompletionCallbackInThreadPool {
            get {
                return _completionCallbackInThreadPool;
            }
            set {
                _completionCallbackInThreadPool = value;
            }
        }

        /// <summary>
        /// Default wait is 50 milliseconds; the setter stores any value unchecked.
        /// </summary>
        private static int _epollWaitMilliseconds = 50;

        /// <summary>
        /// The timeout milliseconds of epoll wait notification events.
        /// </summary>
        public static int EpollWaitMilliseconds
        {
            get
            {
                return _epollWaitMilliseconds;
            }
            set
            {
                _epollWaitMilliseconds = value;
            }
        }
    }
}
