using System;
using System.Threading;

namespace UDT
{
    /// <summary>
    ///   Completion callback helper to avoid stack overflow.
    /// 
    ///   Normally all async completion callbacks are called via thread pool.
    ///   But we can call them synchronously when we need a hign performance, i.e.,
    ///    for System.Net.Sockets.Socket.UseOnlyOverlappedIO
    ///    = false/UdtGlobalSettings.CompletionCallbackInThreadPool = false.
    /// 
    ///  (ex1) Write() -> I/O completion port -> epoll thread -> Write Complete() ->
    ///        Continuation Action of a caller -> [Write() ->(sync callback),(sync callback) ..,].
    ///        
    ///  (ex2) Read() -> packet recv -> epoll thread -> Read Complete() -> caller's continuation
    ///        -> [Write() -> recv packet -> epoll thread -> Write() Complete() -> caller's continuation
    ///        -> Read() -> packet received -> ... (sync callback),(sync callback) ..,].
    /// </summary>
    internal static class EpollCompletionCaller
    {
        /// <summary>
        /// Deepest inline nesting allowed per thread. A completion arriving deeper than this goes
        /// to the thread pool, which starts it on a fresh stack.
        /// </summary>
        private const int MAX_REENTRANT_COUNT = 50;

        /// <summary>
        /// Per-thread, so each thread counts only its own nested completions.
        /// </summary>
        [ThreadStatic]
        private static int _reentrantCount;

        public static void CallComplete<T>(UDTAsyncResult<T> result, Exception ex)
        {
            CallComplete(result, preferSyncCall: false, ex: ex);
        }

        public static void CallComplete<T>(UDTAsyncResult<T> result, bool preferSyncCall, Exception ex)
        {
            // && binds tighter than ||. The thread pool is used when sync is not preferred and the
            // global setting asks for it, or whenever the limit is passed, whatever the
            // preference.
            if (!preferSyncCall && UdtGlobalSettings.CompletionCallbackInThreadPool
                || _reentrantCount > MAX_REENTRANT_COUNT)
            {
                ThreadPool.QueueUserWorkItem(_ =>
                {
                    // The pool thread starts with an empty stack, so the sync preference is
                    // dropped there.
                    result.Complete(synchronously: false, ex: ex);
                });
                return;
            }

            // finally restores the depth even when the continuation throws.
            try
            {
                ++_reentrantCount;
                result.Complete(synchronously: preferSyncCall, ex: ex);
            }
            finally
            {
                --_reentrantCount;
            }
        }
    }
}
