/*
 * Handler signature for network availability changes, receiving NetworkAvailabilityEventArgs.
 */
namespace UDT
{
    internal delegate void NetworkAvailabilityChangedEventHandler(object sender, NetworkAvailabilityEventArgs e);
}
