' Wraps another PieceWriter and forwards every close, flush, read and write to it unchanged,
' logging each call with the path and first torrent file. Reads and writes also feed separate
' speed monitors, so each logged transfer carries a running byte total and rate. The inner writer
' must be given at construction and stays exposed for callers that need it.
Imports TalvoMex.I264Player.Common.Diagnostics
Imports MonoTorrent.Common
Imports MonoTorrent.Client
Imports MonoTorrent.Client.PieceWriters
Imports log4net

Public Class LoggingDiskWriter
    Inherits PieceWriter

    Protected ReadOnly Log As ILog = LoggingUtils.GetLog(Me.GetType())

    ''' <summary>
    ''' One monitor per direction keeps read and write totals apart.
    ''' </summary>
    Private _readMonitor As New SpeedMonitor, _writeMonitor As New SpeedMonitor

    Private _innerWriter As PieceWriter

    Public Sub New(ByVal innerWriter As PieceWriter)
        If innerWriter Is Nothing Then
            Throw New ArgumentNullException("innerWriter", "innerWriter is nothing.")
        End If

        _innerWriter = innerWriter
    End Sub

    Public Overrides Sub Close(ByVal path As String, ByVal files() As TorrentFile)
        Log.InfoFormat("Close: {0}, {1}", path, files.FirstOrDefault())
        _innerWriter.Close(path, files)
    End Sub

    Public Overrides Sub Flush(ByVal path As String, ByVal files() As TorrentFile)
        Log.InfoFormat("Flush: {0}, {1}", path, files.FirstOrDefault())
        _innerWriter.Flush(path, files)
    End Sub

    Public Overrides Sub Flush(ByVal path As String, ByVal files() As TorrentFile, ByVal pieceIndex As Integer)
        Log.InfoFormat("Flush: {0}, {1}, {2}", path, files.FirstOrDefault(), pieceIndex)
        _innerWriter.Flush(path, files, pieceIndex)
    End Sub

    Public Overrides Function Read(ByVal data As BufferedIO) As Integer
        ' The inner read runs first; its returned count, not the requested size, is what gets
        ' counted.
        Dim Result As Integer = _innerWriter.Read(data)

        ' Add the bytes read
        _readMonitor.AddDelta(Result)
        _readMonitor.Tick()

        Log.DebugFormat("Read: Current={0}, Total={1}, Rate={2}, {3}, {4}", _
                        Result, _readMonitor.Total, _readMonitor.Rate, _
                        data.Path, data.Files.FirstOrDefault())

        Return Result
    End Function

    Public Overrides Sub Write(ByVal data As BufferedIO)
        ' Bytes are counted only after the inner write returns, so a write that throws is neither
        ' counted nor logged.
        _innerWriter.Write(data)

        ' Add the bytes written
        _writeMonitor.AddDelta(data.Count)
        _writeMonitor.Tick()

        Log.DebugFormat("Write: Current={0}, Total={1}, Rate={2}, {3}, {4}", _
                        data.Count, _writeMonitor.Total, _writeMonitor.Rate, _
                        data.Path, data.Files.FirstOrDefault())
    End Sub

    Public ReadOnly Property InnerWriter() As PieceWriter
        Get
            Return _innerWriter
        End Get
    End Property
End Class
