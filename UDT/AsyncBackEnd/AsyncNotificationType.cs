using System;

namespace UDT.AsyncBackEnd
{
    /// <summary>
    /// The socket events an asynchronous request waits for, or that a back end reports.
    /// </summary>
    [Flags]
    internal enum AsyncNotificationType
    {
        None = 0,
        Read = 1,
        Write = 2,
        Error = 4
    }
}
