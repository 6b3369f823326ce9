/*
 * Handler signature for network address change notifications with plain event arguments.
 */
using System;

namespace UDT
{
    internal delegate void NetworkAddressChangedEventHandler(object sender, EventArgs e);
}
