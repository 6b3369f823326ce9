/*
 * Declares the native entry that binds a socket id to read, write and close event handles, plus a
 * pointer-sized -1 invalid-handle value.
 */
using System;
using System.Runtime.InteropServices;
using System.Security;

namespace UDT.EventNotification
{
    internal static class EventNotificationBackEndApi
    {

        [DllImport("udt.dll", EntryPoint = "assoc_event", CallingConvention = CallingConvention.Cdecl)]
        [SuppressUnmanagedCodeSecurity]
        public static extern int AssocEvent(int u, IntPtr readEvent, IntPtr writeEvent, IntPtr closeEvent);

        public static readonly IntPtr INVALID_HANDLE_VALUE = new IntPtr(-1);
    }
}
