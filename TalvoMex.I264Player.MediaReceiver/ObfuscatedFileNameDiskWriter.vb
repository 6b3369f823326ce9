' Stores torrent files under hashed names in the cache instead of their torrent paths, and
' recovers from disk-full errors during writes. Each TorrentFile is mapped once to a cache path
' that serves writing, reading and space release. On a disk-full write it closes the files, has
' CacheManager free space and retries; when space is still short it raises DiskFull and retries
' again only if a handler sets Handled.
Imports TalvoMex.I264Player.Common.Diagnostics
Imports MonoTorrent.Common
Imports MonoTorrent.Client
Imports MonoTorrent.Client.PieceWriters
Imports log4net
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Runtime.InteropServices

Friend Class ObfuscatedFileNameDiskWriter
    Inherits DiskWriter

    Private _paths As Dictionary(Of TorrentFile, String) = New Dictionary(Of TorrentFile, String)

    ''' <summary>
    ''' Shared by all instances, so hashing is serialized with SyncLock.
    ''' </summary>
    Private Shared ReadOnly _hasher As HashAlgorithm = MD5.Create()

    Private ReadOnly Log As ILog

    Public Event DiskFull As EventHandler(Of DiskFullEventArgs)

    Public Sub New()
        Log = LoggingUtils.GetLog(Me.GetType())
    End Sub

    Public Sub New(ByVal maxOpenFiles As Integer)
        MyBase.New(maxOpenFiles)
        Log = LoggingUtils.GetLog(Me.GetType())
    End Sub

    Public Shared Function ObfuscateFileName(ByVal file As MonoTorrent.Common.TorrentFile) As String
        ' Path and length together feed the hash, so the same path with a different length gets
        ' another cache name.
        Dim nameBytes As Byte() = Encoding.UTF8.GetBytes(file.Path + file.Length.ToString)
        SyncLock _hasher
            _hasher.Initialize()
            _hasher.TransformFinalBlock(nameBytes, 0, nameBytes.Length)
            ' Base64 can contain '/', which is swapped for '@' to keep the name a single path
            ' segment, then '.data' is appended.
            Return String.Format("{0}.{1}", Convert.ToBase64String(_hasher.Hash).Replace("/", "@"), "data")
        End SyncLock
    End Function

    Protected Overloads Function GenerateFilePath(ByVal file As TorrentFile) As String
        ' Resolved once per file and remembered, so a file keeps the same cache path for this
        ' writer's lifetime.
        If Not _paths.ContainsKey(file) Then
            _paths.Add(file, CacheManager.LocateCacheFile(ObfuscateFileName(file)))
        End If
        Return _paths(file)
    End Function

    Protected Overrides Function GenerateFilePath(ByVal file As MonoTorrent.Common.TorrentFile, ByVal path As String) As String
        ' The path argument is ignored; the location comes only from the file itself.
        Return GenerateFilePath(file)
    End Function

    Public Function GetReadStream(ByVal file As TorrentFile) As Stream
        Return New FileStream(GetFilePath(file), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
    End Function

    Public Function GetFilePath(ByVal [file] As TorrentFile) As String
        Return GenerateFilePath(file)
    End Function

    Private Shared Function IsDiskFullException(ByVal ex As IOException) As Boolean
        Return Marshal.GetLastWin32Error() = 112 OrElse ex.Message.Contains("Win32 IO returned 112")
    End Function

    Public Overrides Sub Write(ByVal data As MonoTorrent.Client.BufferedIO)
        Try
            MyBase.Write(data)
        Catch iex As IOException
            If IsDiskFullException(iex) Then
                Do
                    Try
                        Log.Warn("Disk is full, trying to get some space...")
                        Try
                            MyBase.Close("", data.Files)
                        Catch ex As Exception
                            Log.Warn("Exception when closing file stream - CHECK THIS IF AN EXCEPTION IS THROWN IN FINALIZER THREAD LATER. ", ex)
                        End Try
                        ' Asks for twice the pending byte count at the first file's cache path,
                        ' for example 32768 bytes for a 16384-byte block.
                        CacheManager.ReleaseDiskSpaceForFile(GetFilePath(data.Files(0)), data.Count * 2)
                        MyBase.Write(data)
                        Exit Do
                    Catch inner_iex As IOException
                        If IsDiskFullException(inner_iex) Then
                            Dim args As New DiskFullEventArgs(GenerateFilePath(data.Files(0)))
                            RaiseEvent DiskFull(Me, args)
                            ' Without Handled the loop ends by throwing; with it, close, release
                            ' and write run again.
                            If Not args.Handled Then
                                Throw New IOException("Disk is full.", inner_iex)
                            End If
                        Else
                            Throw
                        End If
                    End Try
                Loop
            Else
                Throw
            End If
        End Try
    End Sub

End Class
