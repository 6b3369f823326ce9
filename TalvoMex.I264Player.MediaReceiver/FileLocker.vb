' Keeps a read handle open on chosen files, keyed by full path, and closes those handles on
' request. LockFile opens and records a stream, UnlockFile closes and drops one, and
' UnlockAllFiles or Dispose close every recorded stream. All access to the single dictionary of
' streams runs under a lock on that dictionary, so changes to it from several threads do not
' interleave.
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Diagnostics
Imports System.IO

Friend Class FileLocker
    Inherits LoggableClass
    Implements IDisposable

    ''' <summary>
    ''' Where the separator is a backslash, as on Windows, paths compare without case, so C:\A.mp4
    ''' and c:\a.mp4 share one entry; elsewhere the match is exact.
    ''' </summary>
    Private _lockedFiles As Dictionary(Of String, FileStream) = New Dictionary(Of String, FileStream)( _
                If(Path.DirectorySeparatorChar.Equals("\"c), _
                    StringComparer.InvariantCultureIgnoreCase, _
                    StringComparer.InvariantCulture))

    Public Sub LockFile(ByVal fileName As String)
        If String.IsNullOrEmpty(fileName) Then
            Throw New ArgumentException("fileName is null or empty.", "fileName")
        End If

        ' Full paths make relative and absolute spellings of the same file hit one entry.
        fileName = Path.GetFullPath(fileName)

        Log.InfoFormat("Locking {0}", fileName)
        SyncLock _lockedFiles
            ' Locking an already locked file does nothing and opens no second handle, so a single
            ' UnlockFile releases it.
            If _lockedFiles.ContainsKey(fileName) Then
                Log.InfoFormat("{0} is already locked", fileName)
                Return
            Else
                ' FileShare.ReadWrite lets others keep reading and writing the file; if the open
                ' throws, nothing is added.
                _lockedFiles.Add(fileName, File.Open(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            End If
        End SyncLock
    End Sub

    Public Sub UnlockFile(ByVal fileName As String)
        If String.IsNullOrEmpty(fileName) Then
            Throw New ArgumentException("fileName is null or empty.", "fileName")
        End If

        fileName = Path.GetFullPath(fileName)

        Log.InfoFormat("Unlocking {0}", fileName)
        SyncLock _lockedFiles
            Dim fs As FileStream = Nothing
            If Not _lockedFiles.TryGetValue(fileName, fs) Then
                Log.InfoFormat("{0} is not locked", fileName)
                Return
            Else
                CloseStream(fs)
                _lockedFiles.Remove(fileName)
            End If
        End SyncLock
    End Sub

    Private Sub CloseStream(ByVal stream As Stream)
        Try
            ' Close failures are logged and swallowed so the entry is still removed afterwards.
            stream.Close()
        Catch ex As Exception
            Log.Warn("Unable to close stream: ", ex)
        End Try
    End Sub

    Public Sub UnlockAllFiles()
        SyncLock _lockedFiles
            Dim stream As FileStream
            For Each stream In _lockedFiles.Values
                CloseStream(stream)
            Next
            _lockedFiles.Clear()
        End SyncLock
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                UnlockAllFiles()
            End If

            _lockedFiles = Nothing
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
