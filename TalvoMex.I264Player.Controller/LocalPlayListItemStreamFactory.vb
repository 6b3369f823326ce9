Imports System.IO
Imports TalvoMex.I264Player.MediaReceiver

''' <summary>
''' Opens a saved movie file for reading, positioned at the start of its movie data.
''' </summary>
<Serializable()> _
Public Class LocalPlayListItemStreamFactory
    Implements IStreamFactory

    Private ReadOnly _filePath As String
    Private ReadOnly _offset As Long

    Public Sub New(filePath As String, offset As Long)
        _filePath = filePath
        _offset = offset
    End Sub

    Public Function CreateStream() As Stream Implements IStreamFactory.CreateStream
        Dim s As Stream = File.Open(_filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
        s.Position = _offset
        Return s
    End Function
End Class
