using System;
using System.Net;
using System.Runtime.InteropServices;
using System.Net.Sockets;
using UDT.AsyncBackEnd;
using UDT.Epoll;
using System.Threading;
using System.Security;
using System.IO;
using System.Reflection;
using System.Diagnostics;
#pragma warning disable 219

#pragma warning disable 216

namespace UDT
{
    /// <summary>
    /// Represents an UDT socket.
    /// </summary>
    /// <remarks>
    /// The methods and properties of this class are analogous to <see cref="System.Net.Sockets.Socket"/>.<br/>
    /// AsyncMode is an UdtNet extension. It allows you to use this socket in the asynchronous methods of this class without a dedicated thread for this AsyncOperation.
    /// </remarks>
    public sealed class UDTSocket : IDisposable
    {
        /// <summary>
        /// Indicates error in UDT library methods.
        /// </summary>
        internal static int UDT_ERROR = -1;
        /// <summary>
        /// Indicates invalid socket for Accept method.
        /// </summary>
        internal static int UDT_INVALID_SOCK = -1;

        /// <summary>
        /// Creates a new instance of the <see cref="UDTSocket"/> class.
        /// </summary>
        /// <param name="handle">UDT socket handle.</param>
        /// <param name="socketType"><see cref="SocketType"/> of the new socket.</param>
        /// <param name="remoteEndPoint">Remote end point of new socket.</param>
        /// <param name="localEndPoint">Local end point of new socket.</param>
        private UDTSocket(int handle, SocketType socketType, IPEndPoint remoteEndPoint, IPEndPoint localEndPoint)
        {
            // Used for accepted sockets, whose handle and both end points are already known.
            this._socketType = socketType;
            this._handle = handle;
            this._remoteEndPoint = remoteEndPoint;
            this._localEndPoint = localEndPoint;
        }

        /// <summary>
        /// Creates a new instance of the <see cref="UDTSocket"/> class.
        /// </summary>
        /// <param name="addressFamily">A <see cref="AddressFamily"/> value that specifies the addressing scheme that the socket uses.</param>
        public UDTSocket(AddressFamily addressFamily) : this(addressFamily, SocketType.Stream)
        {
        }

        /// <summary>
        /// Creates a new instance of the <see cref="UDTSocket"/> class.
        /// </summary>
        /// <param name="addressFamily">A <see cref="AddressFamily"/> value that specifies the addressing scheme that the socket uses.</param>
        /// <param name="socketType">A <see cref="SocketType"/> value that specifies the type of socket to use.</param>
        public UDTSocket(AddressFamily addressFamily, SocketType socketType)
        {
            this._socketType = socketType;
            this._handle = UDTSocket.API_UDTSocket((int)addressFamily, (int)socketType, 0);
        }

        /// <summary>
        /// Gets socket local end point and update local end point.
        /// </summary>
        private void UpdateLocalEndPoint()
        {
            SocketAddress socketAddress = new SocketAddress(AddressFamily.InterNetwork, 32);
            byte[] buffer = new byte[socketAddress.Size];
            int nameLength;
            if (UDTSocket.UDT_ERROR == API_Getsockname(this._handle, buffer, out nameLength))
            {
                throw new UDTSocketException();
            }
            // Only the nameLength bytes written by getsockname are copied; the rest of the
            // SocketAddress keeps its initial contents.
            for (int i = 0; i < nameLength; i++)
            {
                socketAddress[i] = buffer[i];
            }
            // Relies on _localEndPoint already being set; it is reached only from Bind.
            this._localEndPoint = (IPEndPoint)this._localEndPoint.Create(socketAddress);
        }

        /// <summary>
        /// Used by non-listener UDT sockets to issue a connection request to listener UDT socket.
        /// Synchronous <see cref="Connect"/> operation is supported by .NET framework.
        /// </summary>
        /// <param name="remoteEP">An <see cref="EndPoint"/> that represents the remote device.</param>
        public void Connect(EndPoint remoteEP)
        {
            // The serialized sockaddr is copied into a plain array for the native call, for
            // example 16 bytes for IPv4 and 28 for IPv6.
            SocketAddress socketAddress = ((IPEndPoint)remoteEP).Serialize();
            byte[] buf = new byte[socketAddress.Size];
            for (int i = 0; i < socketAddress.Size; i++)
            {
                buf[i] = socketAddress[i];
            }

            var result = API_UDTConnect(this._handle, buf, socketAddress.Size);
            if (UDTSocket.UDT_ERROR == result)
            {
                throw new UDTSocketException();
            }
            // The remote end point is recorded only after the connect succeeds.
            this._remoteEndPoint = (IPEndPoint)remoteEP;
        }

        /// <summary>
        /// Binds socket to a local address and port. Supports listener socket.
        /// </summary>
        /// <param name="localEP">An <see cref="EndPoint"/> that represents the local device.</param>
        public void Bind(EndPoint localEP)
        {
            // Set before binding because UpdateLocalEndPoint uses this instance as the template
            // for Create.
            this._localEndPoint = (IPEndPoint)localEP;
            SocketAddress socketAddress = ((IPEndPoint)localEP).Serialize();
            byte[] buf = new byte[socketAddress.Size];
            for (int i = 0; i < socketAddress.Size; i++)
            {
                buf[i] = socketAddress[i];
            }

            var result = API_Bind(this._handle, buf, socketAddress.Size);
            if (UDTSocket.UDT_ERROR == result)
            {
                throw new UDTSocketException();
            }
            // Port 0 lets the library choose a port, so the real one has to be read back.
            if (((IPEndPoint)localEP).Port == 0)
            {
                //if the port number is 0 then UDT library binds us to a port.
                //we need to update the local end point in this case.
                this.UpdateLocalEndPoint();
            }
        }

        /// <summary>
        /// Listens for connections on the socket. Supports listener socket.
        /// </summary>
        /// <param name="backlog">The maximum length of the pending connections queue.</param>
        public void Listen(int backlog)
        {
            if (UDTSocket.UDT_ERROR == API_Listen(this._handle, backlog))
            {
                throw new UDTSocketException();
            }
        }

        /// <summary>
        /// Called by server to accepts a incoming connection request. Supports listener socket, blocking.
        /// <see cref="BeginAccept"/> supports non-blocking operation.<see cref="Accept"/> operation supported by .NET framework.
        /// </summary>
        /// <returns>A <see cref="UDTSocket"/>.</returns>
        public UDTSocket Accept()
        {
            Exception exception;
            var res = AcceptInternal(out exception);
            if (exception != null)
                throw exception;
            return res;
        }

        /// <summary>
        /// Errors come back through ex instead of being thrown, so the async path can inspect them
        /// without a try/catch.
        /// </summary>
        private UDTSocket AcceptInternal(out Exception ex)
        {
            ex = null;
            // The serialized any-address only sizes and shapes the buffer that accept fills with
            // the peer address.
            EndPoint endPoint = new IPEndPoint(IPAddress.IPv6Any, 0);
            SocketAddress socketAddress = ((IPEndPoint)endPoint).Serialize();
            byte[] tempBuffer = new byte[socketAddress.Size];
            for (int i = 0; i < socketAddress.Size; i++)
            {
                tempBuffer[i] = socketAddress[i];
            }
            int nameLength = 0;
            var result = API_Accept(this._handle, tempBuffer, out nameLength);
            if (UDTSocket.UDT_INVALID_SOCK == result)
            {
                var acceptEx = new UDTSocketException();
                ex = IsAsyncBlockingException(acceptEx)
                    ? acceptEx
                    : new InvalidOperationException("Unable to accept socket, accept() failed.", acceptEx);
                return null;
            }
            for (int i = 0; i < socketAddress.Size; i++)
            {
                socketAddress[i] = tempBuffer[i];
            }
            // The template is picked by the family the library returned, so Create builds the
            // matching end point type.
            IPEndPoint remoteEndPoint = socketAddress.Family == AddressFamily.InterNetwork
                ? new IPEndPoint(IPAddress.Any, 0)
                : new IPEndPoint(IPAddress.IPv6Any, 0);
            remoteEndPoint = (IPEndPoint)remoteEndPoint.Create(socketAddress);

            nameLength = socketAddress.Size;
            // The local end point of the accepted socket is read from the new handle, not from the
            // listener.
            if (UDTSocket.UDT_ERROR == API_Getsockname(result, tempBuffer, out nameLength))
            {
                // The new handle is closed here because no UDTSocket will own it on this failure
                // path.
                API_Close(result);
                ex = new InvalidOperationException("Unable to accept socket, getsockname() failed.", new UDTSocketException());
                return null;
            }

            for (int i = 0; i < socketAddress.Size; i++)
            {
                socketAddress[i] = tempBuffer[i];
            }
            IPEndPoint localEndPoint = socketAddress.Family == AddressFamily.InterNetwork
                ? new IPEndPoint(IPAddress.Any, 0)
                : new IPEndPoint(IPAddress.IPv6Any, 0);
            localEndPoint = (IPEndPoint)localEndPoint.Create(socketAddress);

            // The accepted socket inherits the listener's socket type, which decides between send
            // and sendmsg later, and its blocking mode, which the library copies from the listener.
            return new UDTSocket(result, this._socketType, remoteEndPoint, localEndPoint) { _asyncMode = this._asyncMode };
        }

        /// <summary>
        /// Disposes the UdtSocket.
        /// </summary>
        public void Close()
        {
            this.Dispose();
        }

        #region Send and Receive

        /// <summary>
        /// Sends data on a connected <see cref="UDTSocket"/> using the specified <see cref="SocketFlags"/>. This method is synchronous.
        /// </summary>
        /// <param name="buffer">An array of type <see cref="Byte"/> that contains the data to be sent.</param>
        /// <returns>The number of bytes sent to the <see cref="UDTSocket"/>.</returns>
        public int Send(byte[] buffer)
        {
            return this.Send(buffer, SocketFlags.None);
        }

        /// <summary>
        /// Sends data on a connected <see cref="UDTSocket"/> using the specified <see cref="SocketFlags"/>. This method is synchronous.
        /// </summary>
        /// <param name="buffer">An array of type <see cref="Byte"/> that contains the data to be sent.</param>
        /// <param name="socketFlags">A bitwise combination of the <see cref="SocketFlags"/> values.</param>
        /// <returns>The number of bytes sent to the Socket.</returns>
        public int Send(byte[] buffer, SocketFlags socketFlags)
        {
            // Only this overload rejects an empty buffer; the offset overloads accept a length of
            // 0.
            if (buffer == null || buffer.Length == 0)
            {
                throw new ArgumentException("buffer is null or empty.", "buffer");
            }
            return this.Send(buffer, buffer.Length, socketFlags);
        }

        /// <summary>
        /// Sends data on a connected <see cref="UDTSocket"/> using the specified <see cref="SocketFlags"/>. This method is synchronous.
        /// </summary>
        /// <param name="buffer">Byte array.</param>
        /// <param name="length">Send count in bytes.</param>
        /// <param name="socketFlags">Socket flags.</param>
        /// <returns>Bytes sent.</returns>
        public int Send(byte[] buffer, int length, SocketFlags socketFlags)
        {
            return Send(buffer, 0, length, socketFlags);
        }

        private int SendInternal(byte[] buffer, int offset, int length, out Exception ex)
        {
            ex = null;
            int ret;
            // The array is pinned so its address stays fixed while native code reads it. It is
            // freed in finally so a failing call cannot leave it pinned.
            GCHandle dataHandle = GCHandle.Alloc(buffer, GCHandleType.Pinned);
            try
            {
                // Address of buffer[offset]: with offset 10, native code starts at the eleventh
                // byte.
                IntPtr base_ = new IntPtr(dataHandle.AddrOfPinnedObject().ToInt64() + offset);
                // Message sockets go through sendmsg with ttl -1 and in-order delivery; stream
                // sockets use send.
                if (_socketType == SocketType.Dgram)
                    ret = API_Sendmsg(this._handle, base_, length, -1, true);
                else
                    ret = API_Send(this._handle, base_, length, 0);
                if (ret == UDT_ERROR)
                {
                    var exc = new UDTSocketException();
                    // Latching the flag makes every later Send and BeginSend throw before reaching
                    // the native call.
                    if (exc.ErrorCode == UDTErrorCode.ECONNLOST)
                        _connectionLost = true;
                    ex = exc;
                }
                else if (ret == 0 && _sendTimeout > -1)
                    ex = new TimeoutException();
            }
            finally
            {
                dataHandle.Free();
            }
            return ret;
        }

        private void CheckOperation(byte[] buffer, int offset, int length)
        {
            // A negative handle means the socket was closed or never got a native handle.
            if (_handle < 0)
                throw new InvalidOperationException("Connection is closed");
            if (buffer == null)
                throw new ArgumentNullException("buffer", "Buffer cannot be null.");
            if (offset < 0)
                throw new ArgumentOutOfRangeException("offset", "Non-negative number required.");
            if (length < 0)
                throw new ArgumentOutOfRangeException("count", "Non-negative number required.");
            // Written as a subtraction so offset + length cannot overflow. With Length 100, offset
            // 90 and length 20, 10 < 20 throws.
            if (buffer.Length - offset < length)
                throw new ArgumentException("Offset and length were out of bounds for the array or count is greater than the number of elements from index to the end of the source collection.");
        }

        /// <summary>
        /// Sends data on a connected <see cref="UDTSocket"/> using the specified <see cref="SocketFlags"/>.
        /// </summary>
        /// <param name="buffer">Send buffer.</param>
        /// <param name="offset">Buffer offset.</param>
        /// <param name="length">Send count in bytes.</param>
        /// <param name="socketFlags">Socket flags.</param>
        /// <returns>Bytes sent.</returns>
        public int Send(byte[] buffer, int offset, int length, SocketFlags socketFlags)
        {
            CheckDisposed();
            CheckOperation(buffer, offset, length);
            if (_connectionLost)
                throw new InvalidOperationException("Connection is closed");

            Exception ex;
            var res = SendInternal(buffer, offset, length, out ex);
            if (ex != null)
                throw ex;
            return res;
        }

        private int ReceiveInternal(byte[] buffer, int offset, int length, out Exception ex)
        {
            ex = null;
            int ret = 0;
            GCHandle dataHandle = GCHandle.Alloc(buffer, GCHandleType.Pinned);
            try
            {
                IntPtr base_ = new IntPtr(dataHandle.AddrOfPinnedObject().ToInt64() + offset);
                if (_socketType == SocketType.Dgram)
                    ret = API_Recvmsg(this._handle, base_, length);
                else
                    ret = API_Receive(this._handle, base_, length, 0);

                if (ret == UDT_ERROR)
                {
                    var exc = new UDTSocketException();
                    // A lost connection is turned into a 0-byte read with no exception, like end
                    // of stream. The latched flag then makes later receives return 0 without
                    // calling into the library.
                    if (exc.ErrorCode == UDTErrorCode.ECONNLOST)
                    {
                        _connectionLost = true;
                        ret = 0;
                    }
                    else
                        ex = exc;
                }
                else if (ret == 0 && _recvTimeout > -1)
                    ex = new TimeoutException();
            }
            finally
            {
                dataHandle.Free();
            }

            return ret;
        }

        /// <summary>
        /// Receives data from connected socket into a byte array.
        /// </summary>
        /// <param name="buffer">A byte array to store the received data.</param>
        /// <param name="length">The length of the data to receive.</param>
        /// <param name="socketFlags">Socket flags.</param>
        /// <returns>The number of bytes received.</returns>
        public int Receive(byte[] buffer, int length, SocketFlags socketFlags)
        {
            return Receive(buffer, 0, length, socketFlags);
        }

        /// <summary>
        /// Receives data from connected socket into a byte array.
        /// </summary>
        /// <param name="buffer">A byte array to store the received data.</param>
        /// <param name="offset">Receive buffer offset.</param>
        /// <param name="length">The length of the data to receive.</param>
        /// <param name="socketFlags">Socket flags.</param>
        /// <returns>The number of bytes received.</returns>
        public int Receive(byte[] buffer, int offset, int length, SocketFlags socketFlags)
        {
            CheckDisposed();
            CheckOperation(buffer, offset, length);
            // Returns 0 instead of throwing, so callers see a lost connection as end of data.
            if (_connectionLost)
                return 0;
            try
            {
                Exception ex;
                var res = ReceiveInternal(buffer, offset, length, out ex);
                if (ex != null)
                    throw ex;
                return res;
            }
            catch (Exception)
            {
                throw;
            }
        }

        #endregion

        #region Socket Options
        /// <summary>
        /// Sets the specified UDT socket option to the specified integer value.
        /// </summary>
        /// <param name="optionLevel">One of the <see cref="SocketOptionLevel"/> values.</param>
        /// <param name="optionName">One of the <see cref="UDTSocketOptionName"/> values.</param>
        /// <param name="optionValue">	A value of the option.</param>
        public void SetSocketOption(SocketOptionLevel optionLevel, UDTSocketOptionName optionName, int optionValue)
        {
            SetSocketOption(optionLevel, optionName, (object)optionValue);
        }

        /// <summary>
        /// Sets the specified UDT socket option to the specified value, represented as an object.
        /// </summary>
        /// <param name="optionLevel">One of the <see cref="SocketOptionLevel"/> values.</param>
        /// <param name="optionName">One of the <see cref="UDTSocketOptionName"/> values.</param>
        /// <param name="optionValue">A <see cref="System.Int32"/>, <see cref="System.Int64"/> or <see cref="System.Net.Sockets.LingerOption"/> value of the option.</param>
        public void SetSocketOption(SocketOptionLevel optionLevel, UDTSocketOptionName optionName, object optionValue)
        {
            this.CheckDisposed();

            byte[] buffer;
            // Only boxed int, long and LingerOption values are accepted; anything else throws
            // before the native call.
            if (optionValue is int)
                buffer = BitConverter.GetBytes((int)optionValue);
            else if (optionValue is long)
                buffer = BitConverter.GetBytes((long)optionValue);
            else if (optionValue is LingerOption)
            {
                var lo = (LingerOption)optionValue;
                // Enabled goes in the low 16 bits and LingerTime in the high bits. Enabled with
                // LingerTime 5 gives 1 | (5 << 16) = 327681.
                buffer = BitConverter.GetBytes((lo.Enabled ? 1 : 0) | (lo.LingerTime << 16));
            }
            else
                throw new NotImplementedException();

            try
            {
                var ret = API_Setsockopt(this._handle, (int)optionLevel, optionName, buffer, buffer.Length);
                if (ret == UDT_ERROR)
                {
                    throw new UDTSocketException();
                }

                // The timeouts are cached only after the native call succeeds. SendInternal and
                // ReceiveInternal read them to decide whether a zero return is a timeout.
                switch (optionName)
                {
                    case UDTSocketOptionName.UDT_SNDTIMEO:
                        _sendTimeout = (int)optionValue;
                        break;
                    case UDTSocketOptionName.UDT_RCVTIMEO:
                        _recvTimeout = (int)optionValue;
                        break;
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Gets the specified UDT socket option.
        /// </summary>
        /// <param name="optionLevel">One of the <see cref="SocketOptionLevel"/> values.</param>
        /// <param name="optionName">One of the fields of the <see cref="UDTSocketOptionName"/>.</param>
        /// <returns>Raw UDT socket option value.</returns>
        public byte[] GetSocketOption(SocketOptionLevel optionLevel, UDTSocketOptionName optionName)
        {
            this.CheckDisposed();

            // 256 bytes is the most any option value can return; the array is trimmed to the
            // length the library reports.
            byte[] optionValue = new byte[256];
            int optionLength;
            if (API_Getsockopt(this._handle, (int)optionLevel, optionName, optionValue, out optionLength) == UDT_ERROR)
            {
                throw new UDTSocketException();
            }
            Array.Resize(ref optionValue, optionLength);
            return optionValue;
        }
        #endregion

        /// <summary>
        /// Gets an int value for specified UDT socket option.
        /// </summary>
        /// <param name="optionLevel">One of the <see cref="SocketOptionLevel"/> values.</param>
        /// <param name="optionName">One of the fields of the <see cref="UDTSocketOptionName"/>.</param>
        /// <returns>An int value of specified UDT socket option.</returns>
        public int GetSocketOptionInt(SocketOptionLevel optionLevel, UDTSocketOptionName optionName)
        {
            // Reads only the first 4 bytes; a value shorter than 4 bytes makes BitConverter throw.
            return BitConverter.ToInt32(GetSocketOption(optionLevel, optionName), 0);
        }

        /// <summary>
        /// Static, so replacing it changes the back end for every socket in the process.
        /// </summary>
        internal static UDT.AsyncBackEnd.IAsyncBackEnd AsyncBackEnd
        {
            get { return _async; }
            set { _async = value; }
        }

        #region UDT_API

        [DllImport("udt.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "socket")]
        [SuppressUnmanagedCodeSecurity]
        private static extern int API_UDTSocket(int af, int type, int protocol);
        [DllImport("udt.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "connect")]
        [SuppressUnmanagedCodeSecurity]
        private static extern int API_UDTConnect(int handle, [In]byte[] name, int namelen);
        [DllImport("udt.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "startup")]
        [SuppressUnmanagedCodeSecurity]
        private static extern int API_UDTStartup();
        [DllImport("udt.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "cleanup")]
        [SuppressUnmanagedCodeSecurity]
        private static extern int API_UDTCleanup();
        [DllImport("udt.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "bind")]
        [SuppressUnmanagedCodeSecurity]
        private static extern int API_Bind(int handle, [In]byte[] name, int namelen);
        [DllImport("udt.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "listen")]
        [SuppressUnmanagedCodeSecurity]
        private static extern int API_Listen(int handle, int backlog);
        [DllImport("udt.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "accept")]
        [SuppressUnmanagedCodeSecurity]
        private static extern int API_Accept(int handle, [Out]byte[] name, out int namelen);
        [DllImport("udt.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "close")]
        [SuppressUnmanagedCodeSecurity]
        private static extern int API_Close(int handle);
        [DllImport("udt.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "send")]
        [SuppressUnmanagedCodeSecurity]
        private static extern int API_Send(int handle, IntPtr buffer, int len, int flags);
        [DllImport("udt.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "recv")]
        [SuppressUnmanagedCodeSecurity]
        private static extern int API_Receive(int handle, IntPtr buffer, int len, int flags);
        [DllImport("udt.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "sendmsg")]
        [SuppressUnmanagedCodeSecurity]
        private static extern int API_Sendmsg(int handle, IntPtr buffer, int len, int ttl, bool inorder);
        [DllImport("udt.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "recvmsg")]
        [SuppressUnmanagedCodeSecurity]
        private static extern int API_Recvmsg(int handle, IntPtr buffer, int len);
        [DllImport("udt.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "select")]
        [SuppressUnmanagedCodeSecurity]
        private static extern int API_Select(
        [In]int ignoredParameter,
        [In, Out]IntPtr[] readfds,
        [In, Out]IntPtr[] writefds,
        [In, Out]IntPtr[] exceptfds,
        [In]ref TimeValue timeout);
        [DllImport("udt.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "setsockopt")]
        [SuppressUnmanagedCodeSecurity]
        private static extern int API_Setsockopt(int handle, int level, UDTSocketOptionName option, byte[] optionValue, int optlen);
        [DllImport("udt.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "getsockopt")]
        [SuppressUnmanagedCodeSecurity]
        private static extern int API_Getsockopt(int handle, int level, UDTSocketOptionName option, [Out]byte[] optionValue, out int optlen);
        [DllImport("udt.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "getpeername")]
        [SuppressUnmanagedCodeSecurity]
        private static extern int API_Getpeername(int handle, [Out]byte[] name, out int namelen);
        [DllImport("udt.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "getsockname")]
        [SuppressUnmanagedCodeSecurity]
        private static extern int API_Getsockname(int handle, [Out]byte[] name, out int namelen);
        [DllImport("udt.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "getsockstate")]
        [SuppressUnmanagedCodeSecurity]
        private static extern int API_GetSocketState(int sock, [MarshalAs(UnmanagedType.Bool)]out bool readable, [MarshalAs(UnmanagedType.Bool)]out bool writable, [MarshalAs(UnmanagedType.Bool)]out bool broken);

        private static void InitUDT()
        {
            UDTSocket.API_UDTStartup();
        }
        #endregion

        #region Variables

        /// <summary>
        /// Represents the UDT socket handle.
        /// </summary>
        private int _handle = -1;
        /// <summary>
        /// Indicates socket type.
        /// </summary>
        private SocketType _socketType;
        /// <summary>
        /// -1 means no timeout was set through SetSocketOption; the value is cached, not read back
        /// from the library.
        /// </summary>
        private int _sendTimeout = -1;
        private int _recvTimeout = -1;
        /// <summary>
        /// Once set, this is never cleared for the lifetime of the socket.
        /// </summary>
        private bool _connectionLost;
        /// <summary>
        /// Represents remote end point of socket.
        /// </summary>
        private IPEndPoint _remoteEndPoint;
        /// <summary>
        /// Represents local end point of socket.
        /// </summary>
        private IPEndPoint _localEndPoint;
        private bool _asyncMode;
        private object _internalState;
        private static UDT.AsyncBackEnd.IAsyncBackEnd _async;
        /// <summary>
        /// Changed with Interlocked because End calls can run on other threads than Begin calls.
        /// </summary>
        private int _asyncOperationsInProgress;
        private bool _disposed;
        #endregion

        /// <summary>
        /// Static constructor.
        /// </summary>
        static UDTSocket()
        {
            // The assembly's directory is appended to this process's Path before any native call,
            // so udt.dll next to the assembly can be found when the first P/Invoke loads it.
            var path = Environment.GetEnvironmentVariable("Path");
            Environment.SetEnvironmentVariable("Path", path + ";" + Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location));

            // Startup must run before any socket is created, and the static constructor runs
            // before the first instance.
            InitUDT();
            // One back end instance serves every socket in the process.
            _async = new Epoll.Epoll();

            // Cleanup is tied to process exit so the library is shut down even if ShutDownUDT is
            // never called.
            AppDomain.CurrentDomain.ProcessExit    +=
                new EventHandler(CurrentDomain_ProcessExit);
        }

        /// <summary>
        /// Cleanups UDT.
        /// <remarks>Note that, you should call it once you're finished working with UDT.</remarks>
        /// </summary>
        public static void ShutDownUDT()
        {
            // Errors are swallowed because this also runs during process exit, where an exception
            // would have nowhere useful to go.
            try
            {
                UDTSocket.API_UDTCleanup();
            }
            catch
            {
                Console.WriteLine("ShutDownUDT: cleanup error.");
            }
        }

        /// <summary>
        /// Handles the Exit event of the CurrentDomain control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
        private static void CurrentDomain_ProcessExit(object sender, EventArgs e)
        {
            // Mono 6.8 hands the handler no usable sender, so the domain is named here.
            AppDomain.CurrentDomain.ProcessExit -=
                new EventHandler(CurrentDomain_ProcessExit);
            ShutDownUDT();
        }

        #region Duplicates and partial duplicates from Socket

        /// <summary>
        /// Calls to this method are removed unless TRACE_UDT_VERY_VERBOSE is defined.
        /// </summary>
        [Conditional("TRACE_UDT_VERY_VERBOSE")]
        static void UDTTrace(string message)
        {
        }

        internal bool EpollRegistered
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets a <see cref="Boolean"/> value that indicates whether async mode of socket is 
        /// active.
        /// </summary>
        public bool AsyncMode
        {
            get
            {
                return this._asyncMode;
            }
            set
            {
                // Setting the same value again is a no-op, so the socket is not registered with
                // the back end twice.
                if (this._asyncMode == value)
                {
                    return;
                }
                if (this._asyncOperationsInProgress > 0)
                {
                    throw new InvalidOperationException("Can't change AsyncMode while there are asynchronous operations in progress.");
                }
                this._asyncMode = value;
                // 0 makes the native send and receive calls non-blocking in async mode; 1 restores
                // blocking calls.
                SetSocketOption(SocketOptionLevel.Socket, UDTSocketOptionName.UDT_RCVSYN, value ? 0 : 1);
                SetSocketOption(SocketOptionLevel.Socket, UDTSocketOptionName.UDT_SNDSYN, value ? 0 : 1);
                if (value)
                {
                    _async.RegisterSocket(this);
                }
            }
        }

        /// <summary>
        /// Checks whether exception will cause asynchronous blocking operation.
        /// </summary>
        /// <param name="ex">Exception.</param>
        /// <returns><b>true</b> if exception is cause by asynchronous blocking operation.</returns>
        private static bool IsAsyncBlockingException(Exception ex)
        {
            var udtEx = ex as UDTSocketException;
            // These are the would-block errors of non-blocking mode. Any other error ends an async
            // operation.
            return udtEx != null && (udtEx.ErrorCode == UDTErrorCode.EASYNCSND ||
                  udtEx.ErrorCode == UDTErrorCode.EASYNCRCV);
        }

        /// <summary>
        /// Gets socket states.
        /// </summary>
        /// <param name="readable">its value is <b>true</b>, if socket is readable.</param>
        /// <param name="writable">its value is <b>true</b>, if socket is writable.</param>
        /// <param name="broken">its value is <b>true</b>, if socket is broken.</param>
        private void GetSocketState(out bool readable, out bool writable, out bool broken)
        {
            if (API_GetSocketState(this.Handle, out readable, out writable, out broken) < 0)
            {
                throw new UDTSocketException();
            }
        }

        private void CheckAsyncMode()
        {
            if (!this.AsyncMode)
            {
                throw new InvalidOperationException("AsyncMode is not active.");
            }
        }

        private void CheckPreAsyncOperation(byte[] buffer, int offset, int length)
        {
            this.CheckDisposed();
            this.CheckOperation(buffer, offset, length);
            this.CheckAsyncMode();
        }

        #region Async operations control code
        /// <summary>
        /// Operations report failure through ex instead of throwing, so would-block errors can be
        /// checked cheaply on every retry.
        /// </summary>
        private delegate T AsyncOperation<T>(out Exception ex);

        /// <summary>
        /// Predicate type for operation completion test.
        /// </summary>
        /// <param name="readable">its value is <b>true</b>, if socket is readable.</param>
        /// <param name="writable">its value is <b>true</b>, if socket is writable.</param>
        /// <param name="broken">its value is <b>true</b>, if socket is broken.</param>
        /// <returns><b>true</b> if operation is in complete state.</returns>
        private delegate bool TrySyncFirstPredicate(bool readable, bool writable, bool broken);

        private void ProcessAsyncOperation<T>(AsyncNotificationType notificationType, AsyncOperation<T> operation, TrySyncFirstPredicate trySyncFirst, UDTAsyncResult<T> result)
        {
            // Off the polling thread, the operation is tried once directly if the socket state
            // already looks ready. It completes right here unless it fails with a would-block
            // error. On the polling thread this attempt is skipped and the request is always
            // queued.
            if (!_async.IsInPollingThread())
            {
                // standard way
                bool readable, writable, broken;
                GetSocketState(out readable, out writable, out broken);
                // Broken counts as ready so the operation runs and reports the error instead of
                // waiting forever.
                if (trySyncFirst(readable, writable, broken))
                {
                    Exception ex;
                    result.Result = operation(out ex);
                    // A null exception or any error other than EASYNCSND/EASYNCRCV ends the
                    // operation now. Only the would-block errors fall through to queuing.
                    if (ex == null || !IsAsyncBlockingException(ex))
                    {
                        // The extra true argument is passed only on this direct path, never from
                        // the queued callback below.
                        EpollCompletionCaller.CallComplete<T>(result, true, ex);
                        return;
                    }
                }
            }
            var request = new AsyncRequest(
                notificationType,
                this,
                (req, type, ex) =>
                {
                    // The back end reported a failure before the operation ran, so the result is
                    // set without calling it: UDT_ERROR for int operations, the default value
                    // otherwise.
                    if (ex != null)
                    {
                        if (typeof(T) == typeof(Int32))
                        {
                            result.Result = (T)(object)UDT_ERROR;
                        }
                        else
                        {
                            result.Result = default(T);
                        }
                        EpollCompletionCaller.CallComplete<T>(result, ex);
                        return true;
                    }
                    result.Result = operation(out ex);
                    // Returning false tells the back end the operation would still block; true is
                    // returned only after completion has been signalled.
                    if (IsAsyncBlockingException(ex))
                    {
                        return false;
                    }
                    EpollCompletionCaller.CallComplete<T>(result, ex);
                    return true;
                });
            _async.AddRequest(request);
        }
        #endregion

        /// <summary>
        /// Begins an asynchronous send operation. Supports non blocking.<see cref="Send"/> operation supported by .NET framework.
        /// </summary>
        /// <param name="buffer">An array of type <see cref="Byte"/> that contains the data to be sent.</param>
        /// <param name="offset">The offset in the buffer.</param>
        /// <param name="length">Length of buffer.</param>
        /// <param name="callback">The AsyncCallback delegate.</param>
        /// <param name="state">State of the operation.</param>
        /// <returns>Async operation result.</returns>
        public IAsyncResult BeginSend(byte[] buffer, int offset, int length, AsyncCallback callback, object state)
        {
            CheckPreAsyncOperation(buffer, offset, length);
            if (_connectionLost)
                throw new InvalidOperationException("Connection is closed");

            var result = new UDTAsyncResult<int>(callback, state);
            // This counter is decremented only in EndAsyncOperation, so AsyncMode stays locked
            // until every Begin call is matched by an End call.
            Interlocked.Increment(ref _asyncOperationsInProgress);
            int bytesSent = 0;
            // bytesSent is captured by this closure and persists across every call the back end
            // makes to it, so each retry resumes where the previous one stopped. With length 1000,
            // a first call sending 600 leaves bytesSent at 600, and the next call sends from
            // offset + 600 with 400 bytes.
            AsyncOperation<int> send = (out Exception ex) =>
                {
                    int ret = SendInternal(buffer, offset + bytesSent, length - bytesSent, out ex);
                    // On error the raw return value is passed through, not the running total, so a
                    // failure after a partial send does not report bytesSent.
                    if (ex != null)
                        return ret;
                    bytesSent += ret;
                    if (bytesSent < length)
                        ex = new UDTSocketException(UDTErrorCode.EASYNCSND, "We have not sent all data.");
                    return bytesSent;
                };
            ProcessAsyncOperation(
                AsyncNotificationType.Write,
                send,
                (readable, writable, broken) => writable || broken,
                result);

            return result;
        }

        /// <summary>
        /// Begins an asynchronous receive operation. Supports non blocking.<see cref="Send"/> operation supported by .NET framework.
        /// </summary>
        /// <param name="buffer">Receive buffer.</param>
        /// <param name="offset">Offset in the buffer.</param>
        /// <param name="length">Length of buffer to receive data.</param>
        /// <param name="callback">The AsyncCallback delegate.</param>
        /// <param name="state">State of the operation.</param>
        /// <returns>Async operation result.</returns>
        public IAsyncResult BeginReceive(byte[] buffer, int offset, int length, AsyncCallback callback, object state)
        {
            CheckPreAsyncOperation(buffer, offset, length);
            var result = new UDTAsyncResult<int>(callback, state);
            // The counter is raised before the connection-lost shortcut, so an immediately
            // completed receive still needs EndReceive to release it.
            Interlocked.Increment(ref _asyncOperationsInProgress);
            if (_connectionLost)
            {
                // Once the connection is lost, this completes at once with 0 bytes, matching the
                // synchronous Receive.
                result.Result = 0;
                result.Complete(true, null);
                return result;
            }

            AsyncOperation<int> receive = (out Exception ex) => ReceiveInternal(buffer, offset, length, out ex);
            ProcessAsyncOperation(
                AsyncNotificationType.Read,
                receive,
                (readable, writable, broken) => readable || broken,
                result);

            return result;
        }

        public IAsyncResult BeginAccept(AsyncCallback callback, object state)
        {
            CheckDisposed();
            CheckAsyncMode();
            var result = new UDTAsyncResult<UDTSocket>(callback, state);
            Interlocked.Increment(ref _asyncOperationsInProgress);
            AsyncOperation<UDTSocket> accept = (out Exception ex) => AcceptInternal(out ex);

            ProcessAsyncOperation(
                AsyncNotificationType.Read,
                accept,
                (readable, writable, broken) => readable || broken,
                result);
            return result;
        }

        private T EndAsyncOperation<T>(IAsyncResult ar)
        {
            var result = ar as UDTAsyncResult<T>;
            if (result == null)
            {
                throw new ArgumentException("Invalid IAsyncResult");
            }
            if (result.Disposed)
            {
                throw new ArgumentException("The IAsyncResult is already used.");
            }
            T retValue;
            // Disposing the result here marks it used, so a second End call with the same
            // IAsyncResult throws instead of reading it again.
            using (result)
            {
                if (!result.IsCompleted)
                {
                    // Blocks the caller until the back end or the direct path completes the
                    // operation.
                    result.AsyncWaitHandle.WaitOne();
                }
                // The counter is decremented before any stored exception is rethrown, so failed
                // operations also release it.
                Interlocked.Decrement(ref _asyncOperationsInProgress);
                result.ThrowExceptionIfPresent();
                retValue = result.Result;
            }
            return retValue;
        }

        public int EndSend(IAsyncResult ar)
        {
            return EndAsyncOperation<int>(ar);
        }

        public int EndReceive(IAsyncResult ar)
        {
            return EndAsyncOperation<int>(ar);
        }

        public UDTSocket EndAccept(IAsyncResult ar)
        {
            return EndAsyncOperation<UDTSocket>(ar);
        }

        #endregion

        #region Internal state storage (such as Epoll back end)

        internal object InternalState { get { return this._internalState; } set { this._internalState = value; } }

        /// <summary>
        /// Compares InternalState with comparand and, if they are equal, replaces them with
        /// newValue.
        /// </summary>
        /// <param name="newValue">New value.</param>
        /// <param name="comparand">Comparand for compare-exchange operation.</param>
        /// <returns>The value of InternalState before the call.</returns>
        internal object InterlockedCompareSetInternalState(object newValue, object comparand)
        {
            // The back end can claim or replace its per-socket state atomically, since
            // InternalState may be accessed from more than one thread.
            return Interlocked.CompareExchange(ref _internalState, newValue, comparand);
        }

        #endregion

        #region OnReinitialize
        private void OnReinitialize(object sender, EventArgs e)
        {
            this.Dispose();
        }
        #endregion

        #region Dispose

        #region destructor
        ~UDTSocket()
        {
            this.Dispose(false);
        }
        #endregion

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        private void Dispose(bool disposing)
        {
            if (!this._disposed)
            {
                // -1 means no native socket is held, so the handle is closed at most once.
                if (this._handle != -1)
                {
                    UDTSocket.API_Close(this._handle);
                    // Only on explicit disposal is the shared back end touched; the finalizer
                    // closes the native handle alone.
                    if (disposing)
                    {
                        // Called before the handle is reset to -1, so Handle still holds the value
                        // the socket was registered under.
                        _async.RemoveSocket(Handle);
                    }
                    // Resetting the handle makes CheckOperation and Connected treat the socket as
                    // closed.
                    this._handle = -1;
                }
                this._disposed = true;
            }
        }

        private void CheckDisposed()
        {
            if (this._disposed)
            {
                throw new ObjectDisposedException(this.GetType().Name);
            }
        }
        #endregion

        #region Properties
        public bool Connected
        {
            get
            {
                // A lost connection is latched, so once it is recorded this never asks the library
                // again.
                if (this._handle < 0 || this._connectionLost)
                {
                    return false;
                }
                var endPoint = new byte[256];
                int namelen;
                // A successful getpeername is taken as proof the peer is still connected. A
                // failure after a connect or accept latches _connectionLost, which also affects
                // Send and Receive.
                if (API_Getpeername(this._handle, endPoint, out namelen) == 0)
                {
                    return true;
                }
                if (this._remoteEndPoint != null)
                    this._connectionLost = true;
                return false;
            }
        }
        public EndPoint LocalEndPoint
        {
            get
            {
                return this._localEndPoint;
            }
        }
        public EndPoint RemoteEndPoint
        {
            get
            {
                return this._remoteEndPoint;
            }
        }
        /// <summary>
        /// Gets the Handle of UdtSocket.
        /// </summary>
        public int Handle
        {
            get
            {
                return this._handle;
            }
        }
        /// <summary>
        /// Gets or sets socket send operation timeout value.
        /// </summary>
        public int SendTimeOut
        {
            get
            {
                // Returns the cached value last set through SetSocketOption, not a value read from
                // the library.
                return _sendTimeout;
            }
            set
            {
                CheckDisposed();
                SetSocketOption(SocketOptionLevel.IP, UDTSocketOptionName.UDT_SNDTIMEO, value);
            }
        }
        /// <summary>
        /// Gets or sets socket receive operation timeout value.
        /// </summary>
        public int ReceiveTimeOut
        {
            get
            {
                return _recvTimeout;
            }
            set
            {
                CheckDisposed();
                SetSocketOption(SocketOptionLevel.IP, UDTSocketOptionName.UDT_RCVTIMEO, value);
            }
        }
        #endregion

        #region NativeStructs
        /// <summary>
        /// Two ints in sequence, laid out for the native select timeout.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        internal struct TimeValue
        {
            public int Seconds;
            public int Microseconds;
        }

        /// <summary>
        /// Sequential layout with fixed inline ANSI strings, so the struct matches the native
        /// layout field for field.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
        internal struct WSAData
        {
            internal short wVersion;
            internal short wHighVersion;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 257)]
            internal string szDescription;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 129)]
            internal string szSystemStatus;
            internal short iMaxSockets;
            internal short iMaxUdpDg;
            internal IntPtr lpVendorInfo;
        }
        #endregion

    }
}
