' Preloads blocks of a media data receiver in the background. The constructor queues DoPreload,
' which requests the last blocks of the file and then, wrapping around, the first ones, and raises
' PreloadComplete when done. CompletedBlockCount and PreloadCompleted report progress while the
' pass runs. Dispose clears the receiver, and the loop stops at its next check.
Imports System.Threading
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Interfaces.Components

Public Class MediaDataReceiverPreloader
    Inherits LoggableClass
    Implements IDisposable

    Private _blocksAtFirst As Integer
    Private _blocksAtLast As Integer
    Private ReadOnly _blockCount As Integer
    Private _receiver As IMediaDataReceiver
    Private _currentBlockIndex As Integer = 0
    Private _loadedBlockCount As Integer

    Private _syncRoot As New Object
    Private Sub DoPreload(state As Object)
        ' Only one pass can hold the lock, so another call made while one is running returns at
        ' once.
        If Not Monitor.TryEnter(_syncRoot) Then
            Return
        End If

        Try
            While True
                If _disposedValue Then
                    Exit Sub
                End If

                If _currentBlockIndex > _blockCount - 1 Then
                    _currentBlockIndex = 0
                End If

                ' Done once the index leaves both ranges. With 10 blocks, 2 first and 3 last, it
                ' loads 7, 8, 9, wraps, loads 0 and 1, then stops at 2. A file with no gap between
                ' the ranges (or none at all) is done once each of its blocks is loaded.
                If (_currentBlockIndex > _blocksAtFirst - 1 AndAlso _currentBlockIndex < _blockCount - _blocksAtLast) OrElse _loadedBlockCount >= _blockCount Then
                    Log.Info("All blocks requested have been preloaded.")
                    _preloadCompleted = True
                    RaiseEvent PreloadComplete(Me, EventArgs.Empty)
                    Exit While
                End If

                Log.DebugFormat("Current block: {0}", _currentBlockIndex)

                Dim receiver = _receiver
                If receiver Is Nothing Then
                    Return
                End If

                ' A block the receiver can't supply yet is retried after half a second, and the
                ' index advances only on success.
                If Not receiver.ReceiveBlock(_currentBlockIndex) Then
                    System.Threading.Thread.Sleep(500)
                Else
                    _currentBlockIndex += 1
                    _loadedBlockCount += 1
                End If

            End While
        Finally
            Monitor.Exit(_syncRoot)
        End Try
    End Sub

    Public Event PreloadComplete As EventHandler

    Public ReadOnly Property CompletedBlockCount() As Integer
        Get
            If PreloadCompleted Then
                Return PreloadBlockCount
            Else
                ' Counts the last-range blocks done so far, then adds the first-range ones after
                ' the wrap. With 10 blocks, 2 first and 3 last, index 7 gives 0, index 9 gives 2,
                ' and index 1 after the wrap gives 4.
                If _currentBlockIndex > _blocksAtFirst - 1 Then
                    Return _blocksAtLast - (_blockCount - _currentBlockIndex)
                Else
                    Return _currentBlockIndex + _blocksAtLast
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property PreloadBlockCount() As Integer
        Get
            Return _blocksAtFirst + _blocksAtLast
        End Get
    End Property

    Public Sub New(receiver As IMediaDataReceiver, blocksAtFirst As Integer, blocksAtLast As Integer)
        _blocksAtFirst = blocksAtFirst
        _blocksAtLast = blocksAtLast
        _receiver = receiver
        ' With a FileLength of 2500 and a BlockSize of 1000, this is Ceiling(2.5) = 3 blocks.
        _blockCount = CInt(Math.Ceiling(CDbl(receiver.FileLength) / receiver.BlockSize))
        If _blockCount < 0 Then
            _blockCount = 0
        End If
        ' The pass starts at the first of the last blocks, for example 10 - 3 = 7. It is clamped
        ' at zero when the file has fewer blocks than the last range.
        _currentBlockIndex = Math.Max(_blockCount - _blocksAtLast, 0)
        ThreadPool.QueueUserWorkItem(AddressOf DoPreload)
    End Sub

    Private _preloadCompleted As Boolean
    Public ReadOnly Property PreloadCompleted() As Boolean
        Get
            Return _preloadCompleted
        End Get
    End Property


#Region "IDisposable Support"
    Private _disposedValue As Boolean = False

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _disposedValue Then
            ' Once disposed, a running pass exits at its next turn of the loop.
            _receiver = Nothing
        End If
        _disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
