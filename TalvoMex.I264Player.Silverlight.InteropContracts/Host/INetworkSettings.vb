' Host contract exposing one read-write Int32 setting, DownloadSpeedLimitKBPS.
Namespace Host

    Public Interface INetworkSettings
        Property DownloadSpeedLimitKBPS() As Int32

    End Interface
End Namespace
