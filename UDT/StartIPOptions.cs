/*
 * Chooses which IP stacks to start; Both is IPv4 OR IPv6.
 */
using System;

namespace UDT
{
    [Flags]
    internal enum StartIPOptions
    {
        None = 0,
        StartIPv4 = 0x01,
        StartIPv6 = 0x02,
        Both = StartIPv4 | StartIPv6,
    }
}
