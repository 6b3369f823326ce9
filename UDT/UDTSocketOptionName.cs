namespace UDT
{
    /// <summary>
    /// The numbers are passed straight to the native option calls, so they must keep these exact
    /// values.
    /// </summary>
    public enum UDTSocketOptionName
    {
        UDT_MSS = 0, // the Maximum Transfer Unit
        UDT_SNDSYN = 1, //if sending is blocking 
        UDT_RCVSYN = 2, //if receiving is blocking
        UDT_CC = 3, // custom congestion control algorithm
        UDT_FC = 4, // Flight flag size (window size)
        UDT_SNDBUF = 5, //maximum buffer in sending queue
        UDT_RCVBUF = 6, // UDT receiving buffer size
        /// <summary>
        /// Linger setting used when the socket closes.
        /// </summary>
        UDT_LINGER = 7,
        UDP_SNDBUF = 8, // UDP sending buffer size
        UDP_RCVBUF = 9, // UDP receiving buffer size
        UDT_MAXMSG = 10, // maximum datagram message size
        UDT_MSGTTL = 11, // time-to-live of a datagram message
        UDT_RENDEZVOUS = 12, // rendezvous connection mode
        UDT_SNDTIMEO = 13, // send() timeout
        UDT_RCVTIMEO = 14, // recv() timeout
        UDT_REUSEADDR = 15, // reuse an exiting port or create a new one
        UDT_MAXBW = 16, // maximum bandwidth (bytes per second) that the connection can use
    };
}
