Imports System.Threading
Imports System.IO
Imports TalvoMex.I264Player.Common.Interfaces.Components
Imports TalvoMex.I264Player.Common.Diagnostics
Imports ICSharpCode.SharpZipLib.Zip
Imports TalvoMex.I264Player.Common.Interfaces
Imports TalvoMex.I264Player.Remoting
Imports TalvoMex.I264Server

Public Class UpdateDownloader
    Implements IRemoteInvoker

    ''' <summary>
    ''' Guards every shared download state change; Unpack() assumes its caller already holds this
    ''' lock.
    ''' </summary>
    Private Shared ReadOnly _syncRoot As New Object()
    Private Shared ReadOnly Log As log4net.ILog = LoggingUtils.GetStaticLog(GetType(UpdateDownloader))

    ''' <summary>
    ''' Shared and declared WithEvents so that the shared DownloadComplete handler stays attached to
    ''' whichever receiver is currently assigned.
    ''' </summary>
    Private Shared WithEvents _receiver As IMediaDataReceiver
    ''' <summary>
    ''' Version of the package the current receiver is fetching; later update data is accepted only
    ''' if it is greater than this.
    ''' </summary>
    Private Shared _versionDownloading As Version

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub OnProcessExit(sender As Object, e As EventArgs)
        Me.Dispose()
    End Sub

    Public Sub Invoke(state As Object) Implements IRemoteInvoker.Invoke
        Dim updateData As ClientInterfaces.UpdateData = TryCast(state, ClientInterfaces.UpdateData)
        CheckUpdateData(updateData)
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ''' <summary>
    ''' Tears down the shared receiver, so disposing any instance stops the download that all
    ''' instances share.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                SyncLock Me
                    RemoveHandler AppDomain.CurrentDomain.ProcessExit, AddressOf OnProcessExit

                    If _receiver IsNot Nothing Then
                        DirectCast(_receiver, IDisposable).Dispose()
                        _receiver = Nothing
                    End If
                End SyncLock
            End If
        End If

        Me.disposedValue = True
    End Sub
#End Region

    Public Sub New()
        AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf OnProcessExit
    End Sub

    ''' <summary>
    ''' Unpacking runs on a thread-pool thread so the receiver's completion event is not blocked by
    ''' file writing and extraction.
    ''' </summary>
    Private Shared Sub _receiver_DownloadComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles _receiver.DownloadComplete
        ThreadPool.QueueUserWorkItem(AddressOf Unpack)
    End Sub

    ''' <summary>
    ''' Replaces any receiver that is fetching an older version, then creates the receiver type
    ''' named by the server, which must be concrete and implement IMediaDataReceiver.
    ''' </summary>
    Private Shared Sub CheckUpdateData(data As ClientInterfaces.UpdateData)
        SyncLock _syncRoot
            'Download data only for newer versions
            If data.Version <= _versionDownloading Then
                Return
            End If

            If _receiver IsNot Nothing AndAlso _versionDownloading < data.Version Then
                DirectCast(_receiver, IDisposable).Dispose()
                _receiver = Nothing
            End If

            If _receiver Is Nothing Then
                _versionDownloading = data.Version

                Dim receiverType As Type = Type.GetType(data.ReceiverTypeName, True)
                If receiverType.IsAbstract OrElse Not GetType(IMediaDataReceiver).IsAssignableFrom(receiverType) Then
                    Throw New InvalidOperationException(String.Format("Type {0} is not a media data receiver.", data.ReceiverTypeName))
                End If

                _receiver = DirectCast(Activator.CreateInstance(receiverType), IMediaDataReceiver)
                _receiver.Initialize(data.InitData)
            End If

            ' Covers a receiver whose data is already complete right after Initialize; in that
            ' case the completion event is not waited for.
            If _receiver.PercentCompleted = 1 Then
                Unpack()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Takes the lock again and re-checks completion, because the receiver may have been replaced
    ''' or already unpacked between the event and this callback.
    ''' </summary>
    Private Shared Sub Unpack(state As Object)
        SyncLock _syncRoot
            If _receiver IsNot Nothing AndAlso _receiver.PercentCompleted = 1 Then
                Unpack()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Copies the received blocks into a temp file, extracts them into the update folder, and then
    ''' releases the receiver; the caller must hold _syncRoot.
    ''' </summary>
    Private Shared Sub Unpack()
        Log.Info("Unpacking update package")
        Dim temp As String = Path.GetTempFileName()

        Dim buffer As Byte() = New Byte(_receiver.BlockSize - 1) {}
        Dim count As Integer
        Using fs As New FileStream(temp, FileMode.Create, FileAccess.Write)
            ' The block count is rounded up so a partial last block is read; for example,
            ' FileLength 2500 and BlockSize 1024 give Ceiling(2.44) = 3 blocks, indices 0 to 2.
            For i As Integer = 0 To CInt(Math.Ceiling(_receiver.FileLength / _receiver.BlockSize)) - 1
                count = _receiver.ReadBlock(i, buffer, 0)
                ' Only the byte count returned by ReadBlock is written, so a short final block
                ' adds no stale buffer bytes.
                fs.Write(buffer, 0, count)
            Next
        End Using

        If Not Directory.Exists(UpdateServices.UpdateFolderPath) Then
            Directory.CreateDirectory(UpdateServices.UpdateFolderPath)
        End If

        Dim fz As New FastZip()
        Try
            ' Runs before extraction; if any entry would escape the update folder, the exception
            ' is caught below and nothing is extracted.
            EnsureEntriesInside(temp, UpdateServices.UpdateFolderPath)
            fz.ExtractZip(temp, UpdateServices.UpdateFolderPath, FastZip.Overwrite.Always, Nothing, Nothing, Nothing, False)
        Catch ex As Exception
            Log.Error("Unable to unpack the package.", ex)
        End Try
        ' The temp package is removed whether or not extraction succeeded.
        File.Delete(temp)

        DirectCast(_receiver, IDisposable).Dispose()
        _receiver = Nothing

        Log.Info("Unpacking completed")
    End Sub

    Private Shared Sub EnsureEntriesInside(zipFileName As String, targetDirectory As String)
        Dim baseDir As String = Path.GetFullPath(targetDirectory)
        ' The trailing separator stops a sibling such as "update2" from passing the prefix check
        ' against "update".
        If Not baseDir.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            baseDir += Path.DirectorySeparatorChar
        End If

        Using zf As New ZipFile(zipFileName)
            For Each entry As ZipEntry In zf
                ' Resolves ".." segments; for example, an entry "..\x.dll" becomes a path beside
                ' the update folder, fails the StartsWith test, and aborts the whole package.
                Dim entryPath As String = Path.GetFullPath(Path.Combine(baseDir, entry.Name))
                If Not entryPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then
                    Throw New IOException(String.Format("Package entry {0} lies outside the target folder.", entry.Name))
                End If
            Next
        End Using
    End Sub
End Class
