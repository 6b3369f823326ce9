/*
 * Implements IAsyncResult for one operation that is finished once, by Complete. Complete records
 * whether the operation ended synchronously and any exception, signals waiters and then invokes
 * the callback. The wait handle is created lazily under a lock and starts signalled if completion
 * has already happened, so a caller that asks for it late does not block. Consumers read Result
 * and call ThrowExceptionIfPresent to rethrow a stored failure wrapped in UdtAsyncException.
 * Dispose closes the wait handle and makes later Complete, AsyncState and AsyncWaitHandle calls
 * throw ObjectDisposedException.
 */
using System;
using System.Threading;

namespace UDT
{
    /// <summary>
    /// Async Result
    /// </summary>
    /// <typeparam name="TResult">task result type</typeparam>
    internal class UDTAsyncResult<TResult> : IAsyncResult, IDisposable
    {
        /// <summary>
        /// Guards the completion state and the lazy creation and closing of the wait handle, so
        /// Complete and AsyncWaitHandle cannot race each other.
        /// </summary>
        private readonly object _syncRoot = new object();
        private object _AsyncState;
        private ManualResetEvent _AsyncWaitHandle;
        private bool _CompletedSynchronously;
        private bool _IsCompleted;
        private bool _disposed;

        public UDTAsyncResult(
            AsyncCallback callback,
            object asyncState)
        {
            Callback = callback;
            _AsyncState = asyncState;
        }

        /// <summary>
        /// task result
        /// </summary>
        public TResult Result
        { get; set; }

        /// <summary>
        /// callback
        /// </summary>
        public AsyncCallback Callback { get; private set; }

        /// <summary>
        /// stored exception
        /// </summary>
        public Exception StoredException { get; private set; }

        /// <summary>
        /// throw stored exception if exist
        /// </summary>
        public void ThrowExceptionIfPresent()
        {
            if (StoredException != null)
            {
                // Wraps instead of rethrowing, so the original exception and its stack trace
                // survive as InnerException.
                throw new UdtAsyncException(StoredException);
            }
        }

        public void Complete(
            bool synchronously,
            Exception ex)
        {
            CheckDisposed();

            lock (_syncRoot)
            {
                // Checked inside the lock so that of two concurrent Complete calls exactly one
                // succeeds and the other throws.
                if (IsCompleted)
                {
                    throw new InvalidOperationException(
                        "The operation is already completed.");
                }

                //complete
                _IsCompleted = true;
                _CompletedSynchronously = synchronously;
                StoredException = ex;
                // The handle exists only if a caller has already requested it; otherwise the
                // getter later creates it already signalled.
                if (_AsyncWaitHandle != null)
                {
                    _AsyncWaitHandle.Set();
                }
            }

            //callback
            if (Callback != null)
            {
                // Runs after the lock is released and the handle is set, so a callback that waits
                // on the handle or reads the state returns immediately.
                Callback.Invoke(this);
            }
        }

        public object AsyncState
        {
            get
            {
                CheckDisposed();
                return _AsyncState;
            }
        }

        public WaitHandle AsyncWaitHandle
        {
            get
            {
                CheckDisposed();

                if (_AsyncWaitHandle == null)
                {
                    lock (_syncRoot)
                    {
                        CheckDisposed();

                        // Checked again inside the lock so two threads never create separate
                        // handles.
                        if (_AsyncWaitHandle == null)
                        {
                            _AsyncWaitHandle = new ManualResetEvent(IsCompleted);
                        }
                    }
                }

                return _AsyncWaitHandle;
            }
        }

        public bool CompletedSynchronously
        {
            get
            {
                return _CompletedSynchronously;
            }
        }

        public bool IsCompleted
        {
            get
            {
                return _IsCompleted;
            }
        }

        public bool Disposed
        {
            get
            {
                return _disposed;
            }
        }

        private void CheckDisposed()
        {
            if (_disposed)
            {
                throw new ObjectDisposedException(GetType().Name);
            }
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                _disposed = true;
                lock (_syncRoot)
                {
                    if (_AsyncWaitHandle != null)
                    {
                        _AsyncWaitHandle.Close();
                    }
                }
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
