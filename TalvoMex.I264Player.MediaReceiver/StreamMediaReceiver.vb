' Serves media data from a readable, seekable stream that already holds everything, split into
' fixed 65536-byte blocks. Initialize must run first: it takes a Stream or builds one from an
' IStreamFactory and checks it, after which ReadBlock seeks to and reads whole blocks under a lock
' on that stream. Because all data is present, completion, received totals and block requests
' report everything done, and Save writes the blocks out through the SaveBlocks extension. Dispose
' releases the stream.
Imports System.IO
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Interfaces.Components

''' <summary>
''' Base class for IMediaDataReceivers made from a Stream.
''' </summary>
Public Class StreamMediaReceiver
    Inherits PlayerComponentBase
    Implements IMediaDataReceiver

#Region "Const "

    ''' <summary>
    ''' Default block size = 64K
    ''' </summary>
    Const DEFAULT_BLOCK_SIZE As Integer = 2 ^ 16

#End Region


#Region "Private Member Variables"

    ''' <summary>
    ''' Set by Initialize and released by Dispose; ReadBlock locks on this object so a seek and its
    ''' reads are not interleaved with another caller's.
    ''' </summary>
    Dim _stream As Stream

#End Region


#Region "IDataReceiver Members"

    ''' <summary>
    ''' Kept private; handlers still attach through IMediaDataReceiver, and derived classes raise it
    ''' through OnBlockReceived.
    ''' </summary>
    Private Event BlockReceived(ByVal sender As Object, ByVal e As BlockReceivedEventArgs) Implements IMediaDataReceiver.BlockReceived
    Public Event DownloadComplete(ByVal sender As Object, ByVal e As EventArgs) Implements IMediaDataReceiver.DownloadComplete
    ' A stream holds its data already: nothing is received, so none of these is raised.
    Private Event DataIntegrityError As EventHandler Implements IMediaDataReceiver.DataIntegrityError
    Private Event DataCorruptionError As EventHandler Implements IMediaDataReceiver.DataCorruptionError


    Protected Overridable Sub OnBlockReceived(ByVal e As BlockReceivedEventArgs)
        RaiseEvent BlockReceived(Me, e)
    End Sub

    Protected Overridable Sub OnDownloadComplete()
        RaiseEvent DownloadComplete(Me, EventArgs.Empty)
    End Sub


    Public Overridable ReadOnly Property BlockSize() As Integer Implements IMediaDataReceiver.BlockSize
        Get
            Return DEFAULT_BLOCK_SIZE
        End Get
    End Property

    Public Overridable ReadOnly Property DownloadSpeed() As Integer Implements IMediaDataReceiver.DownloadSpeed
        Get
            Return 0
        End Get
    End Property

    Public Overridable ReadOnly Property FileLength() As Long Implements IMediaDataReceiver.FileLength
        Get
            Return _stream.Length
        End Get
    End Property

    Public Overridable ReadOnly Property LastRequestedBlock() As Integer Implements IMediaDataReceiver.LastRequestedBlock
        Get
            ' Integer division of the current position: after reading block 0 the position is
            ' 65536, giving 1 - 1 = 0, and before any read position 0 gives -1. After the short
            ' last block of a 100000-byte stream, position 100000 gives 1 - 1 = 0.
            Return System.Convert.ToInt32(_stream.Position \ BlockSize - 1)
        End Get
    End Property

    Public Overridable ReadOnly Property MimeType() As String Implements IMediaDataReceiver.MimeType
        Get
            Return "application/octet-stream"
        End Get
    End Property

    Public Overridable ReadOnly Property PercentCompleted() As Double Implements IMediaDataReceiver.PercentCompleted
        Get
            Return 1.0
        End Get
    End Property

    Public ReadOnly Property DataCorrupted() As Boolean Implements IMediaDataReceiver.DataCorrupted
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property WipReceivedData() As UInt64 Implements IMediaDataReceiver.WipReceivedData
        Get
            ' Both counters report the full stream length because all data is present from the
            ' start.
            Return CULng(FileLength)
        End Get
    End Property

    Public ReadOnly Property ReceivedData() As UInt64 Implements IMediaDataReceiver.ReceivedData
        Get
            Return CULng(FileLength)
        End Get
    End Property

    ''' <summary>
    ''' Nothing is being received, so there is nothing to stop.
    ''' </summary>
    Public Sub Cancel() Implements IMediaDataReceiver.Cancel
    End Sub

    Public Overridable ReadOnly Property SaveSupported() As Boolean Implements IMediaDataReceiver.SaveSupported
        Get
            Return True
        End Get
    End Property

    Public Function Save(ByVal path As String) As FileInfo Implements IMediaDataReceiver.Save
        ' SaveSupported is overridable, so a derived class returning False makes Save throw here.
        If Not SaveSupported Then Throw New NotSupportedException()
        ' SaveBlocks checks PercentCompleted, which is 1.0 here, then writes each block from
        ' ReadBlock into a new file at path.
        Return Me.SaveBlocks(path)
    End Function

    Public Overridable Function GetBlockCompletionPercentage(ByVal blockIndex As Integer) As Double Implements IMediaDataReceiver.GetBlockCompletionPercentage
        Return 1.0
    End Function

    ''' <summary>
    ''' A Stream passed in is used as is and is disposed together with this receiver.
    ''' </summary>
    Public Overridable Sub Initialize(ByVal initData As Object) Implements IMediaDataReceiver.Initialize
        If initData Is Nothing Then
            Throw New ArgumentNullException("initData", "initData is null.")
        ElseIf TypeOf initData Is IO.Stream Then
            _stream = CType(initData, IO.Stream)
        ElseIf TypeOf initData Is IStreamFactory Then
            _stream = CType(initData, IStreamFactory).CreateStream()
        Else
            Throw New ArgumentException("initData must be either a Stream or an IStreamFactory.", "initData")
        End If

        ' Seeking is required because ReadBlock positions the stream at the start of each
        ' requested block.
        If Not _stream.CanRead OrElse Not _stream.CanSeek Then
            Throw New ArgumentException("The stream must be readable and seekable", "initData")
        End If
    End Sub

    ''' <summary>
    ''' Fills buffer from offset with up to BlockSize bytes, so buffer needs room for offset + 65536
    ''' bytes.
    ''' </summary>
    Public Overridable Function ReadBlock(ByVal blockIndex As Integer, ByVal buffer() As Byte, ByVal offset As Integer) As Integer Implements IMediaDataReceiver.ReadBlock
        ' blockIndex is widened to Long before the multiplication, so block 32768 and above
        ' (offset 2^31) seeks without overflow.
        SyncLock _stream 'all of the functions in the class lock around the stream variable 
            'set up file for block reading
            _stream.Seek(CLng(blockIndex) * BlockSize, SeekOrigin.Begin)

            Dim bytesRead As Integer
            Dim bytesReadThisTime As Integer

            Do

                ' Read may return fewer bytes than requested, so the loop asks for the rest of the
                ' block at the next free position.
                bytesReadThisTime = _stream.Read(buffer, offset + bytesRead, BlockSize - bytesRead)
                ' End of stream ends the loop early; for a 100000-byte stream, block 1 returns
                ' 100000 - 65536 = 34464 bytes.
                If bytesReadThisTime <= 0 Then Exit Do

                bytesRead += bytesReadThisTime
                'track totals and make sure to read the whole block 

            Loop Until bytesRead >= BlockSize
            Return bytesRead

        End SyncLock
    End Function

    Public Overridable Function ReceiveBlock(ByVal blockIndex As Integer) As Boolean Implements IMediaDataReceiver.ReceiveBlock
        Return True
    End Function

    ''' <summary>
    ''' Setting the field to Nothing lets a repeated Dispose skip the stream.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso _stream IsNot Nothing Then
            _stream.Dispose()
            _stream = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

End Class
