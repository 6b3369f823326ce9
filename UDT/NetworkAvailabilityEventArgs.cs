/*
 * Event data carrying one read-only flag that tells whether the network is available.
 */
using System;

namespace UDT
{
	internal class NetworkAvailabilityEventArgs : EventArgs
	{
		private bool isAvailable;
		internal NetworkAvailabilityEventArgs(bool isAvailable)
		{
			this.isAvailable = isAvailable;
		}

		public bool IsAvailable {
			get { return this.isAvailable; }
		}
	}
}
