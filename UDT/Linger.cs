/*
 * Pairs a 16-bit on/off switch with a 16-bit linger time.
 */
using System;

namespace UDT
{
    internal struct Linger
    {
        internal Int16 OnOff;
        internal Int16 Time;
    }
}
