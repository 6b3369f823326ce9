using System;
using System.IO;
using System.Net.Sockets;

namespace UDT
{
    /// <summary>Provides the underlying stream of data for UDT network access.</summary>
    public class UDTStream : Stream
    {
        /// <summary>Called from Read().</summary>
        /// <param name="buffer">An array of bytes. When this method returns, the buffer contains the specified byte array with the values between offset and (offset + size – 1) replaced by the bytes read from the current source.</param>
        /// <param name="offset">The zero-based byte offset in buffer at which to begin storing the data read from the current stream.</param>
        /// <param name="count">The maximum number of bytes to be read from the current stream.</param>
        /// <returns>The total number of bytes read into the buffer. This can be less than the number of bytes requested if that many bytes are not currently available, or zero (0) if the end of the stream has been reached.</returns>
        private delegate int ReadDelegate(byte[] buffer, int offset, int count);

        /// <summary>Called from Write().</summary>
        /// <param name="buffer">An array of bytes. This method copies data from buffer to the current stream.</param>
        /// <param name="offset">The zero-based byte offset in buffer at which to begin copying bytes to the current stream.</param>
        /// <param name="count">The maximum number of bytes to be written to the current stream.</param>
        private delegate void WriteDelegate(byte[] buffer, int offset, int count);

        /// <summary>
        /// Bound to this instance's Read and Write, so outside AsyncMode the Begin/End pairs run
        /// the blocking calls through delegate BeginInvoke.
        /// </summary>
        private readonly ReadDelegate _readDelegate;
        private readonly WriteDelegate _writeDelegate;
        private UDTSocket _socket;
        private bool _disposed;

        #region Properties

        /// <summary>Gets a value indicating whether the current stream supports reading.</summary>
        /// <returns>true if the stream supports reading; otherwise, false.</returns>
        public override bool CanRead
        {
            get { return true; }
        }

        /// <summary>Gets a value indicating whether the current stream supports seeking.</summary>
        /// <returns>true if the stream supports seeking; otherwise, false.</returns>
        public override bool CanSeek
        {
            get { return false; }
        }

        /// <summary>Gets a value indicating whether the current stream supports writing.</summary>
        /// <returns>true if the stream supports writing; otherwise, false.</returns>
        public override bool CanWrite
        {
            get { return true; }
        }

        #endregion

        #region Public Methods

        /// <summary>Clears buffers for this stream and causes any buffered data to be written to the underlying device.</summary>
        public override void Flush()
        {
        }

        #endregion

        #region Unsupported Properties and Functions of Stream Class

        /// <summary>This property always throws a NotSupportedException.</summary>
        /// <returns>An int value that indicates the length of the stream in bytes.</returns>
        /// <exception cref="System.NotSupportedException">A call is always made to this property.</exception>
        public override long Length
        {
            get { throw new NotSupportedException(); }
        }

        /// <summary>Gets or Sets the position within the current stream.</summary>
        /// <value>The current position within the stream.</value>
        /// <exception cref="System.NotSupportedException">A call is always made to this property as the Get and Set methods are not supported.</exception>
        public override long Position
        {
            get { throw new NotSupportedException(); }
            set { throw new NotSupportedException(); }
        }

        #endregion

        #region Internal Functions

        private void CheckDisposed()
        {
            if (_socket == null)
            {
                throw new ObjectDisposedException(GetType().Name);
            }
        }

        #endregion

        #region Async Read

        /// <summary>Begin an asynchronous read from a stream.</summary>
        /// <param name="buffer">The buffer that receives the data.</param>
        /// <param name="offset">The location in buffer to begin storing the data.</param>
        /// <param name="count">The number of bytes to read from the stream.</param>
        /// <param name="callback">The AsyncCallback delegate that is executed when BeginRead completes.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult that references the read.</returns>
        public override IAsyncResult BeginRead(byte[] buffer, int offset, int count, AsyncCallback callback, object state)
        {
            CheckDisposed();

            // In AsyncMode the socket's own async receive is used. Otherwise the blocking Read
            // runs through delegate BeginInvoke, which .NET Framework supports.
            if (_socket.AsyncMode)
            {
                return _socket.BeginReceive(buffer, offset, count, callback, state);
            }
            return _readDelegate.BeginInvoke(buffer, offset, count, callback, state);
        }

        /// <summary>Ends an asynchronous stream read operation.</summary>
        /// <param name="asyncResult">The pending asynchronous request.</param>
        /// <returns>The number of bytes read from the stream, between zero (0) and the number of bytes you requested.</returns>
        /// <exception cref="System.ArgumentNullException">asyncResult parameter is null.</exception>
        public override int EndRead(IAsyncResult asyncResult)
        {
            // Must take the same branch as BeginRead so the IAsyncResult returns to the API that
            // created it. AsyncMode has to stay unchanged between the two calls.
            if (_socket.AsyncMode)
            {
                return _socket.EndReceive(asyncResult);
            }
            return _readDelegate.EndInvoke(asyncResult);
        }

        /// <summary>Reads data from the stream.</summary>
        /// <param name="buffer">An array of bytes. When this method returns, the buffer contains the specified byte array with the values between offset and (offset + size – 1) replaced by the bytes read from the current source.</param>
        /// <param name="offset">The zero-based byte offset in buffer at which to begin storing the data read from the current stream.</param>
        /// <param name="count">The maximum number of bytes to be read from the current stream.</param>
        /// <returns>The total number of bytes read into the buffer. This can be less than the number of bytes requested if that many bytes are not currently available, or zero (0) if the end of the stream has been reached.</returns>
        /// <exception cref="System.ArgumentException">Buffer length is less than offset + count.</exception>
        /// <exception cref="System.ArgumentNullException">Buffer is null.</exception>
        /// <exception cref="System.ArgumentOutOfRangeException">Offset or count is less than 0.</exception>
        /// <exception cref="System.ObjectDisposedException">This UDTStream is disposed.</exception>
        public override int Read(byte[] buffer, int offset, int count)
        {
            CheckDisposed();

            if (_socket.AsyncMode)
            {
                // In AsyncMode even the blocking read goes through BeginReceive/EndReceive.
                return _socket.EndReceive(_socket.BeginReceive(buffer, offset, count, null, null));
            }
            return _socket.Receive(buffer, offset, count, SocketFlags.None);
        }

        /// <summary>This method always throws a NotSupportedException.</summary>
        /// <param name="offset">A byte offset relative to the origin parameter.</param>
        /// <param name="origin">A value of type SeekOrigin indicating the reference point used to obtain the new position.</param>
        /// <returns>The new position within the current stream.</returns>
        /// <exception cref="System.NotSupportedException">A call is always made to this method.</exception>
        public override long Seek(long offset, SeekOrigin origin)
        {
            throw new NotSupportedException();
        }

        /// <summary>This method always throws a NotSupportedException.</summary>
        /// <param name="value">The desired length of the current stream in bytes.</param>
        /// <exception cref="System.NotSupportedException">A call is always made to this method.</exception>
        public override void SetLength(long value)
        {
            throw new NotSupportedException();
        }

        #endregion

        #region Async Write

        /// <summary>Begin an asynchronous write to a stream.</summary>
        /// <param name="buffer">The buffer that contains the data to write.</param>
        /// <param name="offset">The byte offset in buffer at which to begin writing.</param>
        /// <param name="count">The maximum number of bytes to write.</param>
        /// <param name="callback">The AsyncCallback delegate that is executed when BeginWrite completes.</param>
        /// <param name="state">An object that contains state information for this request.</param>
        /// <returns>An IAsyncResult that references the asynchronous write.</returns>
        public override IAsyncResult BeginWrite(byte[] buffer, int offset, int count, AsyncCallback callback, object state)
        {
            CheckDisposed();

            if (_socket.AsyncMode)
            {
                // ret is what the caller sees. It completes only after every byte has been sent or
                // a send has failed, however many partial sends that takes.
                var ret = new UDTAsyncResult<object>(callback, state);
                AsyncCallback syncWrapCallback = null;
                // Each follow-up BeginSend gets this wrapper back by casting ar.AsyncState, so one
                // callback drives the whole chain.
                syncWrapCallback = (ar) =>
                    {
                        try
                        {
                            int sent = _socket.EndSend(ar);
                            // offset and count are the captured parameters, advanced after each
                            // partial send. For example, with count 1000 and a first send of 600,
                            // the next BeginSend starts at offset + 600 with 400 left.
                            offset += sent;
                            count -= sent;
                            if (count > 0)
                            {
                                _socket.BeginSend(buffer, offset, count, (AsyncCallback)ar.AsyncState, ar.AsyncState);
                            }
                            else
                            {
                                ret.Complete(false, null);
                            }
                        }
                        catch (Exception ex)
                        {
                            // Once ret has completed, a later failure can no longer be reported
                            // through it, so it is rethrown to whoever invoked this callback.
                            if (ret.IsCompleted)
                            {
                                throw;
                            }

                            ret.Complete(false, ex);
                        }
                    };
                // The first send passes the wrapper as both callback and state, which the wrapper
                // depends on.
                _socket.BeginSend(buffer, offset, count, syncWrapCallback, syncWrapCallback);
                return ret;
            }
            // Outside AsyncMode, the blocking Write runs through BeginInvoke and keeps looping
            // until every byte is sent.
            return _writeDelegate.BeginInvoke(buffer, offset, count, callback, state);
        }

        /// <summary>Ends an asynchronous stream write operation.</summary>
        /// <param name="asyncResult">The pending asynchronous request.</param>
        public override void EndWrite(IAsyncResult asyncResult)
        {
            if (_socket.AsyncMode)
            {
                // Only results produced by the AsyncMode branch of BeginWrite are accepted here.
                var result = asyncResult as UDTAsyncResult<object>;
                if (result == null)
                {
                    throw new ArgumentException("Invalid IAsyncResult.");
                }

                // The result is disposed on leaving this block, including when a stored exception
                // is rethrown.
                using (result)
                {
                    // Blocks until the whole send chain has finished or failed.
                    if (result.IsCompleted == false)
                    {
                        result.AsyncWaitHandle.WaitOne();
                    }

                    // Surfaces a send failure that the BeginWrite callback caught and stored.
                    result.ThrowExceptionIfPresent();
                }
            }
            else
            {
                _writeDelegate.EndInvoke(asyncResult);
            }
        }

        /// <summary>Write a sequence of bytes to the current stream and advances the current position within this stream by the number of bytes written.</summary>
        /// <param name="buffer">An array of bytes. This method copies count bytes from buffer to the current stream.</param>
        /// <param name="offset">The zero-based byte offset in buffer at which to begin copying bytes to the current stream.</param>
        /// <param name="count">The maximum number of bytes to be written to the current stream.</param>
        /// <exception cref="System.ArgumentException">buffer length is less than offset + count.</exception>
        /// <exception cref="System.ArgumentNullException">Buffer is null.</exception>
        /// <exception cref="System.ArgumentOutOfRangeException">offset or count is less than 0.</exception>
        /// <exception cref="System.ObjectDisposedException">This UDTStream is diposed.</exception>
        public override void Write(byte[] buffer, int offset, int count)
        {
            CheckDisposed();

            if (_socket.AsyncMode)
            {
                // Blocking write built on the async chain. EndWrite waits until all bytes are
                // sent.
                EndWrite(BeginWrite(buffer, offset, count, null, null));
            }
            else
            {
                // Send may accept fewer bytes than requested, so the remainder is resent until
                // sent equals count. With count 0, one empty Send is made before the loop ends.
                int sent = 0;
                do
                {
                    sent += _socket.Send(buffer, offset + sent, count - sent, SocketFlags.None);
                } while (sent != count);
            }
        }

        #endregion

        #region Constructor

        /// <summary>Initializes a new instance of the UDTStream Class for the specified UDTSocket.</summary>
        /// <param name="socket">The UDTSocket that will use this instance to access the UDT Network.</param>
        public UDTStream(UDTSocket socket)
        {
            if (socket == null)
            {
                throw new ArgumentNullException("socket", "socket is null.");
            }
            // Reads and writes go straight to the socket, so the connection must already exist.
            if (!socket.Connected)
            {
                throw new ArgumentException("We need a connected socket.", "socket");
            }

            _readDelegate = Read;
            _writeDelegate = Write;
            _socket = socket;
        }

        #endregion

        #region IDisposable

        /// <summary>
        /// Releases the unmanaged resources used by the UDTStream and optionally
        /// releases the managed resources.
        /// </summary>
        /// <param name="disposing">
        /// true to release both managed and unmanaged resources;
        /// false to release only unmanaged resources.
        /// </param>
        protected override void Dispose(bool disposing)
        {
            // _disposed makes repeated Dispose calls close the socket only once. base.Dispose
            // still runs each time.
            if (!_disposed)
            {
                _socket.Close();
                _disposed = true;
            }

            base.Dispose(disposing);
        }

        #endregion
    }
}
