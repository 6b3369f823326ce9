''' <summary>
''' Names shared by the UDT transport of the BitTorrent engine.
''' </summary>
Public NotInheritable Class UdtSupport
    ''' <summary>
    ''' The scheme of the peers a UDT tracker lists under "peers": they are reached over UDT.
    ''' </summary>
    Public Const DEFAULT_PROTOCOL_SCHEME_FOR_PEERS As String = "udt"
End Class
