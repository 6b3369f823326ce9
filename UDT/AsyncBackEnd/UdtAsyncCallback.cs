using System;

namespace UDT.AsyncBackEnd
{
    /// <summary>
    /// Called by a back end when the request's socket reports an event, or with an exception when
    /// the request fails. Returns false while the operation would still block, so the request
    /// keeps waiting.
    /// </summary>
    internal delegate bool UdtAsyncCallback(AsyncRequest request, AsyncNotificationType type, Exception ex);
}
