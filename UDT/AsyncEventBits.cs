/*
 * Defines bit flags for socket event kinds; each of the ten events owns one bit from 0 to 9, and
 * FdAllEvents ORs all of them together.
 */
using System;

namespace UDT
{
    [Flags]
    internal enum AsyncEventBits
    {
        FdNone = 0,
        FdRead = 1 << 0,
        FdWrite = 1 << 1,
        FdOob = 1 << 2,
        FdAccept = 1 << 3,
        FdConnect = 1 << 4,
        FdClose = 1 << 5,
        FdQos = 1 << 6,
        FdGroupQos = 1 << 7,
        FdRoutingInterfaceChange = 1 << 8,
        FdAddressListChange = 1 << 9,

        FdAllEvents = (FdRead | FdWrite | FdOob | FdAccept | FdConnect | FdClose | FdQos | FdGroupQos | FdRoutingInterfaceChange | FdAddressListChange)
    }
}
