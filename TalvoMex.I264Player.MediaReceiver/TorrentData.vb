''' <summary>
''' Pairs a receiver's init data with its saved fast-resume bytes.
''' </summary>
Public Class TorrentData
    Public InitData As UdtBitTorrentMediaReceiverInitData
    Public FastResumeData As Byte()
End Class
