/*
 * Exception for native library failures, holding a UDTErrorCode beside the message. The
 * parameterless constructor pulls both the message and the code from the library's last-error
 * state, so it belongs right after the failing native call.
 */
using System;
using System.Runtime.InteropServices;
using System.Security;

namespace UDT
{
    [Serializable]
    public sealed class UDTSocketException : Exception
    {
        private UDTErrorCode _errorCode;

        [DllImport("udt.dll", EntryPoint = "getlasterrorcode", CallingConvention = CallingConvention.Cdecl)]
        [SuppressUnmanagedCodeSecurity]
        private static extern UDTErrorCode API_GetLastErrorCode();

        [DllImport("udt.dll", EntryPoint = "getlasterrormessage", CallingConvention = CallingConvention.Cdecl)]
        [SuppressUnmanagedCodeSecurity]
        private static extern IntPtr API_GetLastErrorMessage();

        private static string GetLastErrorMessage()
        {

            var ptr = API_GetLastErrorMessage();
            // The native buffer is copied to a managed string before being freed with FreeHGlobal,
            // so the returned string outlives the buffer.
            var result = Marshal.PtrToStringAnsi(ptr);
            Marshal.FreeHGlobal(ptr);
            return result;
        }
        

        public UDTSocketException(UDTErrorCode errorCode, string errorMessage) : base(errorMessage)
        {
            _errorCode = errorCode;
        }

        public UDTSocketException() : base(GetLastErrorMessage())
        {
            _errorCode = API_GetLastErrorCode();
        }

        public UDTErrorCode ErrorCode
        {
            get { return _errorCode; }
            set { _errorCode = value; }
        }
    }

}
