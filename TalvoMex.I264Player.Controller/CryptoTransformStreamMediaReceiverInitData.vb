Imports TalvoMex.I264Player.MediaReceiver

''' <summary>
''' What a CryptoTransformStreamMediaReceiver plays: RealLength bytes stored encrypted in blocks of
''' BlockSize bytes (the last one padded) in the stream that StreamFactory opens, decrypted by the
''' transform that TransformProvider gives.
''' </summary>
<Serializable()> _
Public Class CryptoTransformStreamMediaReceiverInitData
    Public Sub New(realLength As Long, blockSize As Integer, streamFactory As IStreamFactory, transformProvider As ICryptoTransformProvider)
        _realLength = realLength
        _blockSize = blockSize
        _streamFactory = streamFactory
        _transformProvider = transformProvider
    End Sub

    Public ReadOnly Property RealLength As Long
        Get
            Return _realLength
        End Get
    End Property

    Public ReadOnly Property BlockSize As Integer
        Get
            Return _blockSize
        End Get
    End Property

    Public ReadOnly Property StreamFactory As IStreamFactory
        Get
            Return _streamFactory
        End Get
    End Property

    Public ReadOnly Property TransformProvider As ICryptoTransformProvider
        Get
            Return _transformProvider
        End Get
    End Property

    Private _realLength As Long
    Private _blockSize As Integer
    Private _streamFactory As IStreamFactory
    Private _transformProvider As ICryptoTransformProvider
End Class
