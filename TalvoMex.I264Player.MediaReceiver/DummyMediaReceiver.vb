' Stands in for a media data receiver when nothing should be downloaded: it holds no data and
' keeps no state, yet reports the transfer as finished. Completion values are 1.0, block requests
' succeed at once and reads claim a full block, so callers never wait on it. No event is ever
' raised, Initialize and Cancel do nothing, and saving is refused both by SaveSupported and by
' Save.
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Interfaces.Components

''' <summary>
''' This is a dummy implementaiton of IMediaDataReceiver. Use it when you want to disable data downloading. For example, when tracker is not available and there is only seeds in the swarm.
''' </summary>
Public Class DummyMediaReceiver
    Inherits PlayerComponentBase
    Implements IMediaDataReceiver


    ''' <summary>
    ''' Handlers attached to any of these events are accepted but never called.
    ''' </summary>
    Public Event BlockReceived(ByVal sender As Object, ByVal e As BlockReceivedEventArgs) Implements IMediaDataReceiver.BlockReceived
    Public Event DownloadComplete(ByVal sender As Object, ByVal e As EventArgs) Implements IMediaDataReceiver.DownloadComplete
    Public Event DataIntegrityError As EventHandler Implements IMediaDataReceiver.DataIntegrityError
    Public Event DataCorruptionError As EventHandler Implements IMediaDataReceiver.DataCorruptionError


    Public ReadOnly Property BlockSize() As Integer Implements IMediaDataReceiver.BlockSize
        Get
            ' Fixed block size, used both by ReadBlock's reported count and by the GetBlockCount
            ' extension.
            Return 16384
        End Get
    End Property

    Public ReadOnly Property DownloadSpeed() As Integer Implements IMediaDataReceiver.DownloadSpeed
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property FileLength() As Long Implements IMediaDataReceiver.FileLength
        Get
            ' A length of 1 rather than 0 makes GetBlockCount give Ceiling(1 / 16384) = 1, so
            ' callers see one block instead of none.
            Return 1
        End Get
    End Property

    Public Function GetBlockCompletionPercentage(ByVal blockIndex As Integer) As Double Implements IMediaDataReceiver.GetBlockCompletionPercentage
        ' Assume everything is avaliable
        Return 1.0
    End Function

    Public Sub Initialize(ByVal initData As Object) Implements IMediaDataReceiver.Initialize

    End Sub

    Public ReadOnly Property LastRequestedBlock() As Integer Implements IMediaDataReceiver.LastRequestedBlock
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property MimeType() As String Implements IMediaDataReceiver.MimeType
        Get
            Return "application/octet-stream"
        End Get
    End Property

    Public ReadOnly Property PercentCompleted() As Double Implements IMediaDataReceiver.PercentCompleted
        Get
            Return 1.0
        End Get
    End Property

    Public Function ReadBlock(ByVal blockIndex As Integer, ByVal buffer() As Byte, ByVal offset As Integer) As Integer Implements IMediaDataReceiver.ReadBlock
        ' Claims a full block of 16384 bytes was read but never writes into buffer, so the caller
        ' keeps whatever bytes buffer already held from offset on.
        Return Me.BlockSize
    End Function

    ''' <summary>
    ''' There is no data: nothing is received, nothing is corrupted and nothing can be saved.
    ''' </summary>
    Public ReadOnly Property DataCorrupted() As Boolean Implements IMediaDataReceiver.DataCorrupted
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Nothing is received, so the in-progress and total received counters stay at zero while
    ''' PercentCompleted still reports 1.0.
    ''' </summary>
    Public ReadOnly Property WipReceivedData() As UInt64 Implements IMediaDataReceiver.WipReceivedData
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property ReceivedData() As UInt64 Implements IMediaDataReceiver.ReceivedData
        Get
            Return 0
        End Get
    End Property

    Public Sub Cancel() Implements IMediaDataReceiver.Cancel
    End Sub

    Public ReadOnly Property SaveSupported() As Boolean Implements IMediaDataReceiver.SaveSupported
        Get
            Return False
        End Get
    End Property

    Public Function Save(ByVal path As String) As IO.FileInfo Implements IMediaDataReceiver.Save
        ' Fails on every call, in line with SaveSupported returning False; the SaveBlocks
        ' extension is not used here.
        Throw New NotSupportedException()
    End Function

    Public Function ReceiveBlock(ByVal blockIndex As Integer) As Boolean Implements IMediaDataReceiver.ReceiveBlock
        ' Reports the request as satisfied at once, matching GetBlockCompletionPercentage
        ' returning 1.0 for any index.
        Return True
    End Function

End Class
