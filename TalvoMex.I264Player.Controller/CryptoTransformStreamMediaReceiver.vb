Imports System.IO
Imports System.Security.Cryptography
Imports TalvoMex.I264Player.MediaReceiver

''' <summary>
''' Plays a movie stored encrypted block by block (a saved movie): each block is read whole from
''' the stream and decrypted on its own.
''' </summary>
Public Class CryptoTransformStreamMediaReceiver
    Inherits StreamMediaReceiver

    Private _stream As Stream
    Private _origin As Long
    Private _realLength As Long
    Private _blockSize As Integer
    Private _transform As ICryptoTransform

    ''' <summary>
    ''' Takes a CryptoTransformStreamMediaReceiverInitData; the stream's position when opened is
    ''' where block 0 begins.
    ''' </summary>
    Public Overrides Sub Initialize(initData As Object)
        Dim data = CType(initData, CryptoTransformStreamMediaReceiverInitData)
        _realLength = data.RealLength
        _blockSize = data.BlockSize
        _transform = data.TransformProvider.GetTransform()
        _stream = data.StreamFactory.CreateStream()
        _origin = _stream.Position
        MyBase.Initialize(_stream)
    End Sub

    Public Overrides ReadOnly Property BlockSize As Integer
        Get
            Return _blockSize
        End Get
    End Property

    Public Overrides ReadOnly Property FileLength As Long
        Get
            Return _realLength
        End Get
    End Property

    Public Overrides ReadOnly Property LastRequestedBlock As Integer
        Get
            Return CInt((_stream.Position - _origin) \ _blockSize - 1)
        End Get
    End Property

    ''' <summary>
    ''' Decrypted data is not saved again.
    ''' </summary>
    Public Overrides ReadOnly Property SaveSupported As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function ReadBlock(blockIndex As Integer, buffer() As Byte, offset As Integer) As Integer
        Dim length = CInt(Math.Min(_blockSize, _realLength - CLng(blockIndex) * _blockSize))
        If length <= 0 Then Return 0

        Dim encrypted(_blockSize - 1) As Byte
        SyncLock _stream
            _stream.Seek(_origin + CLng(blockIndex) * _blockSize, SeekOrigin.Begin)
            Dim read = 0
            Do While read < _blockSize
                Dim n = _stream.Read(encrypted, read, _blockSize - read)
                If n <= 0 Then Throw New InvalidDataException("The movie file is truncated.")
                read += n
            Loop
            Array.Copy(_transform.TransformFinalBlock(encrypted, 0, _blockSize), 0, buffer, offset, length)
        End SyncLock
        Return length
    End Function
End Class
