/*
 * Defines the exception used for failures in asynchronous operations. The constructor taking only
 * an inner exception supplies a default message, and the protected constructor lets the type be
 * rebuilt during serialization.
 */
using System;
using System.Runtime.Serialization;

namespace UDT
{
    [Serializable]
    public class UdtAsyncException : Exception
    {
        /// <summary>
        /// Creates new UdtAsyncException
        /// </summary>
        public UdtAsyncException(
            Exception innerException)
            : this("Error while processing asynchronous operation.", innerException)
        {
        }

        public UdtAsyncException(
            string message)
            : base(message)
        {
        }

        public UdtAsyncException(
            string message,
            Exception innerException)
            : base(message, innerException)
        {
        }

        /// <summary>
        /// Needed so the Serializable type can be deserialized; it passes the stored state to the
        /// base Exception.
        /// </summary>
        protected UdtAsyncException(
            SerializationInfo info,
            StreamingContext context)
            : base(info, context)
        {
        }
    }
}
