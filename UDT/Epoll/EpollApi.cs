using System;
using System.Runtime.InteropServices;
using System.Security;

namespace UDT.Epoll
{
    /// <summary>
    /// The epoll calls of udt.dll. Wait writes the ids of the readable sockets into the buffer,
    /// then those of the writable ones, and returns their count (more than len when the buffer is
    /// too small), 0 on timeout, -2 for a bad argument and another negative value on error.
    /// </summary>
    internal static class EpollApi
    {
        [DllImport("udt.dll", EntryPoint = "udt_epoll_create", CallingConvention = CallingConvention.Cdecl)]
        [SuppressUnmanagedCodeSecurity]
        public static extern int Create();

        [DllImport("udt.dll", EntryPoint = "udt_epoll_add", CallingConvention = CallingConvention.Cdecl)]
        [SuppressUnmanagedCodeSecurity]
        public static extern int Add(int eid, int socket);

        [DllImport("udt.dll", EntryPoint = "udt_epoll_remove", CallingConvention = CallingConvention.Cdecl)]
        [SuppressUnmanagedCodeSecurity]
        public static extern int Remove(int eid, int socket);

        [DllImport("udt.dll", EntryPoint = "udt_epoll_wait", CallingConvention = CallingConvention.Cdecl)]
        [SuppressUnmanagedCodeSecurity]
        public static extern int Wait(int eid, IntPtr buffer, int len, out int readReady, out int writeReady, int msTimeOut);

        [DllImport("udt.dll", EntryPoint = "udt_epoll_release", CallingConvention = CallingConvention.Cdecl)]
        [SuppressUnmanagedCodeSecurity]
        public static extern int Release(int eid);
    }
}
