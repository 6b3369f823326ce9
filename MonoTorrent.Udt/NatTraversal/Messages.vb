Namespace NatTraversal
    ''' <summary>
    ''' The codes of NatTraversalMessage, sent as 4 bytes in machine byte order.
    ''' </summary>
    Public Enum Messages As Int32
        Request = 1
        Acknowledge
        OK
        Failed
        PairNotFound
        ConnectionRequestReceived
        ConnectionRequired
        ConnectionAccepted
        TryPrivateEndPoint
        PrivateEndPointFailed
    End Enum
End Namespace
