Option Strict On
Option Explicit On

Imports System.IO
Imports System.Security.Cryptography
Imports MiscUtil.Compression.Vcdiff

''' <summary>
''' Utility class to apply deltas to already installed files;
''' </summary>
Public NotInheritable Class InstallUpdateUtils

#Region " Constants "

    Const DELTA_EXTENSION As String = ".vcdiff"
    Const NEW_FILE_EXTENSION As String = ".new"

#End Region

#Region " Public Static Fields "

    Friend Shared Log As TextWriter = If(Console.Out, StreamWriter.Null)

#End Region

#Region " Private Stuff "

    Private Shared Sub TryDelete(ByVal fileName As String)
        Try
            File.Delete(fileName)
        Catch ex As Exception
            Log.WriteLine("Unable to delete {0}: {1}", fileName, ex.Message)
        End Try
    End Sub

#End Region

#Region " Public Static Methods "

    ''' <summary>Process an update delta in the given directory.</summary>
    ''' <param name="targetPath">Path where the delta is (and where the upgrade will be applied to)</param>
    ''' <returns>true if the update succeeded; false otherwise.</returns>
    Public Shared Function ProcessDelta(ByVal targetPath As String) As Boolean
        ' calculating SHA1 hashes is expensive, so we'll keep one object for the whole process:
        Static sha1 As HashAlgorithm = System.Security.Cryptography.SHA1.Create()

        ' Assume good faith :-)
        Dim succeeded As Boolean = True

        ' go through all deltas:
        For Each deltaFile As String In Directory.GetFiles(targetPath, String.Format("*{0}", DELTA_EXTENSION))
            ' For a delta "app.dll.vcdiff" the decoded output goes to "app.dll.new", the old file
            ' is "app.dll" and the expected hash is "app.dll.sha1".
            Dim newFile As String = Path.ChangeExtension(deltaFile, NEW_FILE_EXTENSION)
            Try
                ' Apply the delta to the original file:
                Using oldStream As FileStream = File.OpenRead(Path.ChangeExtension(deltaFile, Nothing)), _
                                   deltaStream As FileStream = File.OpenRead(deltaFile), _
                                   newStream As FileStream = File.Create(newFile)
                    VcdiffDecoder.Decode(oldStream, deltaStream, newStream)
                End Using
            Catch ex As Exception
                succeeded = False
                Log.WriteLine("Error while processing delta for {0}: {1}", Path.ChangeExtension(deltaFile, Nothing), ex.ToString())
                ' Stop at the first failing delta; the rest are not decoded.
                Exit For
            End Try

            ' verify the sha1 hash
            Using newStream As FileStream = File.OpenRead(newFile)
                ' The .sha1 file must hold the raw 20 hash bytes, not hex text, because its bytes
                ' are compared directly with the computed hash.
                Dim hashMatches As Boolean = Enumerable.SequenceEqual(sha1.ComputeHash(newStream), File.ReadAllBytes(Path.ChangeExtension(deltaFile, ".sha1")))
                If hashMatches = False Then
                    Log.WriteLine(String.Format("Hash of {0} is not correct", Path.GetFileNameWithoutExtension(deltaFile)))
                    succeeded = False
                    Exit For
                End If
            End Using

        Next

        ' and delete everything that is not needed anymore:
        If succeeded Then
            ' Subfolders are handled only when this folder's deltas all verified, and All stops at
            ' the first subfolder that fails.
            succeeded = succeeded And Enumerable.All(Directory.GetDirectories(targetPath), AddressOf ProcessDelta)
        End If

        ' Hash and delta files are removed whether or not the update succeeded.
        For Each hashFile As String In Directory.GetFiles(targetPath, "*.sha1")
            TryDelete(hashFile)
        Next

        For Each deltaFile As String In Directory.GetFiles(targetPath, "*.vcdiff")
            TryDelete(deltaFile)
        Next

        ' New files are installed only when this folder and every subfolder succeeded; otherwise
        ' they are discarded so nothing here is half-updated.
        Dim allInstalled As Boolean = True
        For Each newFile As String In Directory.GetFiles(targetPath, "*.new")
            If succeeded Then
                Dim targetName As String = Path.ChangeExtension(newFile, Nothing)
                If Not LockedAwareInstallFile(newFile, targetName) Then
                    Log.WriteLine("Unable to install {0}", targetName)
                    allInstalled = False
                End If
            Else
                TryDelete(newFile)
            End If
        Next

        Return succeeded And allInstalled
    End Function

    ''' <summary>If the file exists, installs it, even if it is "locked" in the filesystem.</summary>
    ''' <param name="source">Path to the source file.</param>
    ''' <param name="target">Path to the target file.</param>
    ''' <returns>true if the installation completed successfully.</returns>
    Public Shared Function LockedAwareInstallFile(ByVal source As String, ByVal target As String) As Boolean
        If (Not File.Exists(source)) Then
            Throw New ArgumentException("source doesn't exist.", "source")
        End If

        ' if the target didn't exist, just move the file:
        If (Not File.Exists(target)) Then
            File.Move(source, target)
            Return True
        End If

        ' Static, so one generator is shared by every call.
        Static r As New Random()

        Dim backupName As String = target & ".backup"
        Try
            ' look for a usable backup name:
            Do
                Try
                    If File.Exists(backupName) Then File.Delete(backupName)
                    Exit Do
                Catch ex As Exception
                    ' A backup that cannot be deleted gets a random extension instead, e.g.
                    ' "app.dll.backup" becomes "app.dll.48213", and the loop tries again.
                    backupName = Path.ChangeExtension(backupName, r.Next().ToString())
                End Try
            Loop

            ' Note: these two operations can be merged in a single FileIO.MoveFile
            ' call, but moveFile is throwing exceptions randomly.
            File.Move(target, backupName)

            ' Moving the old file aside first lets the new file take its name even when the old
            ' one is in use.
            File.Move(source, target)

            Return True
        Catch ex As Exception
            ' Restore only when the old file was moved away but the new one never arrived.
            If Not File.Exists(target) AndAlso File.Exists(backupName) Then
                ' try to restore the backup
                Try
                    File.Move(backupName, target)
                Catch
                    ' we did our best
                End Try
            End If
            Return False
        End Try
    End Function

    ''' <summary>If the target directory exists, installs the source directory there, even if it
    ''' has locked files.
    ''' </summary>
    ''' <returns>true if the installation was successful.</returns>
    Public Shared Function LockedAwareInstallDirectory(ByVal source As String, ByVal target As String) As Boolean
        If (Not Directory.Exists(source)) Then
            Throw New ArgumentException("source doesn't exist.", "source")
        End If
        If (Not Directory.Exists(target)) Then
            Directory.CreateDirectory(target)
        End If

        Dim succeeded As Boolean = True
        ' Copy the files:
        For Each sourceFile As String In Directory.GetFiles(source)
            ' And rather than AndAlso, so every file is still attempted after a failure.
            succeeded = succeeded And LockedAwareInstallFile(sourceFile, Path.Combine(target, Path.GetFileName(sourceFile)))
        Next

        ' Recursively copy the Directories:
        For Each sourceDirectory As String In Directory.GetDirectories(source)
            ' Likewise, every subfolder is still attempted after a failure.
            succeeded = succeeded And LockedAwareInstallDirectory(sourceDirectory, Path.Combine(target, Path.GetFileName(sourceDirectory)))
        Next

        Return succeeded
    End Function

#End Region

#Region " Constructors "

    ''' <summary>
    ''' All members are shared, so no instance is ever needed.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region
End Class
