Imports System.IO
Imports System.Text.RegularExpressions
Imports TalvoMex.I264Player.Silverlight.Hosting
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host
Imports TalvoMex.I264Player.Common.Configuration

Public Class PersistentStorageProvider
    Inherits DispatchObjectImplementerBase
    Implements IPersistentStorageProvider

#Region "Private Fields"

    ''' <summary>
    ''' Holds one PersistentStorage per name, so all callers asking for the same name share its
    ''' contents and its file.
    ''' </summary>
    Private _storageCache As Dictionary(Of String, IPersistentStorage) = New Dictionary(Of String, IPersistentStorage)()

#End Region

#Region "Private Methods"

    Private Function SanitizeFileName(ByVal storageName As String) As String
        ' Each character outside ASCII letters and digits becomes its hex code between
        ' underscores, e.g. "my.store" gives "my_2E_store"; an underscore itself becomes "_5F_".
        Return Regex.Replace(storageName, "[^0-9a-zA-Z]", Function(m) String.Format("_{0:X}_", Convert.ToInt32(m.Value(0))))
    End Function

#End Region

#Region "Public Methods"

    Public Function GetStorage(ByVal storageName As System.String) As IPersistentStorage Implements IPersistentStorageProvider.GetStorage
        Dim v As IPersistentStorage = Nothing
        If Not Me._storageCache.TryGetValue(storageName, v) Then
            ' Files live in a persistentStorage folder under the profile directory, which is
            ' created on the first flush if missing.
            v = New PersistentStorage(Path.Combine(Path.Combine(ConfigurationManager.ProfileDirectory, "persistentStorage"), SanitizeFileName(storageName)))
            Me._storageCache.Add(storageName, v)
        End If

        Return v
    End Function

#End Region

#Region "Protected Methods"

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            For Each v In Me._storageCache.Values
                ' Disposing each cached storage flushes it to disk.
                DirectCast(v, IDisposable).Dispose()
            Next
        End If

        MyBase.Dispose(disposing)
    End Sub

#End Region

End Class
