/*
 * Carries the integer id of the destroyed associated socket to event handlers; the id is set once
 * in the constructor and is read-only outside.
 */
using System;
using UDT.AsyncBackEnd;
using System.Security;
using System.Runtime.ConstrainedExecution;
using System.Runtime.CompilerServices;

namespace UDT.EventNotification
{
    internal class AssociatedSocketDestroyedEventArgs : EventArgs
    {
        public int SocketId { get; private set; }

        public AssociatedSocketDestroyedEventArgs(int socketId)
        {
            SocketId = socketId;
        }
    }
}
