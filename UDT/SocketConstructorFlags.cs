/*
 * Socket creation flags; each member is a distinct single bit, so values combine by bitwise OR.
 */
using System;

namespace UDT
{
    [Flags]
    internal enum SocketConstructorFlags
    {

        WSA_FLAG_MULTIPOINT_C_ROOT = 0x02,
        WSA_FLAG_MULTIPOINT_C_LEAF = 0x04,
        WSA_FLAG_MULTIPOINT_D_ROOT = 0x08,
        WSA_FLAG_MULTIPOINT_D_LEAF = 0x10,
        WSA_FLAG_OVERLAPPED = 0x01,
    }
}
