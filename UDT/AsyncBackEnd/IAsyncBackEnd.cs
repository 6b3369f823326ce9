using System;

namespace UDT.AsyncBackEnd
{
    /// <summary>
    /// A back end that waits for socket events on behalf of UDTSocket's asynchronous operations
    /// (Epoll, EventNotificationBackEnd); one instance serves every socket in the process.
    /// </summary>
    internal interface IAsyncBackEnd : IDisposable
    {
        /// <summary>
        /// True on the back end's own processing thread, where an operation is never tried
        /// directly first.
        /// </summary>
        bool IsInPollingThread();

        /// <summary>
        /// Queues a request; its callback runs when the socket reports the awaited event.
        /// </summary>
        void AddRequest(AsyncRequest req);

        /// <summary>
        /// Drops a closed socket and fails its waiting requests.
        /// </summary>
        void RemoveSocket(int handle);

        /// <summary>
        /// Prepares a socket that enters AsyncMode.
        /// </summary>
        void RegisterSocket(UDTSocket socket);
    }
}
