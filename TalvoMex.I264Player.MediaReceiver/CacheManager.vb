Imports System.IO
Imports TalvoMex.I264Player.Common.Configuration

''' <summary>
''' Places the BitTorrent cache files in the profile's "cache" directory and frees disk space by
''' deleting the cache files least recently written. Every file it has placed is locked with
''' FileLocker for the life of the process and is never deleted to make room.
''' </summary>
Friend NotInheritable Class CacheManager

    Private Const CACHE_DIRECTORY As String = "cache"

    Private Shared ReadOnly _locker As New FileLocker()
    Private Shared ReadOnly _located As New HashSet(Of String)

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property CacheDirectory As String
        Get
            Return Path.Combine(ConfigurationManager.ProfileDirectory, CACHE_DIRECTORY)
        End Get
    End Property

    ''' <summary>
    ''' The full path of the cache file with this name; the file is created empty when missing.
    ''' </summary>
    Public Shared Function LocateCacheFile(ByVal name As String) As String
        Dim filePath As String = Path.GetFullPath(Path.Combine(CacheDirectory, name))
        SyncLock _located
            If _located.Add(filePath) Then
                Directory.CreateDirectory(CacheDirectory)
                Using File.Open(filePath, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
                End Using
                _locker.LockFile(filePath)
            End If
        End SyncLock
        Return filePath
    End Function

    ''' <summary>
    ''' Deletes other cache files, oldest first, until the drive holding filePath has the given
    ''' number of bytes free or no file is left to delete.
    ''' </summary>
    Public Shared Sub ReleaseDiskSpaceForFile(ByVal filePath As String, ByVal bytes As Long)
        Dim drive As New DriveInfo(Path.GetPathRoot(Path.GetFullPath(filePath)))
        Dim candidates As List(Of FileInfo)
        SyncLock _located
            candidates = New DirectoryInfo(CacheDirectory).GetFiles() _
                .Where(Function(f) Not _located.Contains(f.FullName)) _
                .OrderBy(Function(f) f.LastWriteTimeUtc).ToList()
        End SyncLock
        For Each file As FileInfo In candidates
            If drive.AvailableFreeSpace >= bytes Then Return
            Try
                file.Delete()
            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            End Try
        Next
    End Sub

End Class
