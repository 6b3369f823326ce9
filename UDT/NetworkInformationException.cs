/*
 * Win32Exception for network-information failures, built from the last Win32 error, an explicit
 * code, or a SocketError value.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.Serialization;

namespace UDT
{
    [Serializable]
    public class NetworkInformationException : System.ComponentModel.Win32Exception
    {
        public NetworkInformationException()
            : base(Marshal.GetLastWin32Error()) { }
        public NetworkInformationException(int errorCode)
            : base(errorCode) { }
        internal NetworkInformationException(System.Net.Sockets.SocketError socketError)
            : base((int)socketError) { }
        protected NetworkInformationException(SerializationInfo serializationInfo, StreamingContext streamingContext)
            : base(serializationInfo, streamingContext) { }

        /// <summary>
        /// Returns NativeErrorCode, the captured or supplied code, in place of the base class's
        /// HRESULT-style value.
        /// </summary>
        public override int ErrorCode
        {
            get
            {
                return this.NativeErrorCode;
            }
        }
    }
}
