/*
 * Maps native error codes to names, grouped by thousand: for example ECONNLOST 2001 shares the
 * 2000 group with ECONNFAIL and ENOCONN, and EASYNCRCV 6002 sits in the 6000 group.
 */
namespace UDT
{
    // Error codes in udt.cpp
    public enum UDTErrorCode
    {
        /// <summary>
        /// Zero is the only value signalling no error.
        /// </summary>
        SUCCESS = 0,
        ECONNSETUP = 1000,
        ENOSERVER = 1001,
        ECONNREJ = 1002,
        ESOCKFAIL = 1003,
        ESECFAIL = 1004,
        ECONNFAIL = 2000,
        ECONNLOST = 2001,
        ENOCONN = 2002,
        ERESOURCE = 3000,
        ETHREAD = 3001,
        ENOBUF = 3002,
        EFILE = 4000,
        EINVRDOFF = 4001,
        ERDPERM = 4002,
        EINVWROFF = 4003,
        EWRPERM = 4004,
        EINVOP = 5000,
        EBOUNDSOCK = 5001,
        ECONNSOCK = 5002,
        EINVPARAM = 5003,
        EINVSOCK = 5004,
        EUNBOUNDSOCK = 5005,
        ENOLISTEN = 5006,
        ERDVNOSERV = 5007,
        ERDVUNBOUND = 5008,
        ESTREAMILL = 5009,
        EDGRAMILL = 5010,
        EDUPLISTEN = 5011,
        ELARGEMSG = 5012,
        EASYNCFAIL = 6000,
        EASYNCSND = 6001,
        EASYNCRCV = 6002
    }
}
