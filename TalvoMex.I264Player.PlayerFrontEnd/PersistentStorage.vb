Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports TalvoMex.I264Player.Common.Diagnostics
Imports TalvoMex.I264Player.Silverlight.Hosting
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host
Imports Newtonsoft.Json
Imports TalvoMex.I264Player.Common

Public Class PersistentStorage
    Inherits DispatchObjectImplementerBase
    Implements IPersistentStorage

#Region "Private Fields"
    ''' <summary>
    ''' Four-byte marker written unencrypted at the start of every flushed file; LoadItems decrypts
    ''' only data that begins with it.
    ''' </summary>
    Private Const ENCRYPT_SIGNATURE As Integer = &H201FFFF

    Private _dictionary As IDictionary(Of String, String)
    Private _storageFilePath As String

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Any read, decrypt or parse failure is logged and leaves an empty dictionary, so the object
    ''' is usable after construction.
    ''' </summary>
    Private Sub LoadItems()
        If File.Exists(_storageFilePath) Then
            Try
                Dim data = File.ReadAllBytes(_storageFilePath)
                ' A file shorter than four bytes makes ToInt32 throw, which the Catch below
                ' handles like any other unreadable file.
                If BitConverter.ToInt32(data, 0) = ENCRYPT_SIGNATURE Then
                    ' Decrypts everything after the marker; a file without the marker is read as
                    ' plain UTF-8 JSON.
                    data = EncryptionManager.Algorithm.CreateDecryptor().TransformFinalBlock(data, 4, data.Length - 4)
                End If
                Dim serialized = Encoding.UTF8.GetString(data)
                _dictionary = JsonConvert.DeserializeObject(Of IDictionary(Of String, String))(serialized)
            Catch ex As Exception
                Log.WarnFormat("Unable to deserialize {0} to a dictionary: {1}", _storageFilePath, ex)
            End Try
        End If

        ' Covers a missing file, a failed read, and JSON that deserializes to null.
        If _dictionary Is Nothing Then
            _dictionary = New Dictionary(Of String, String)()
        End If
    End Sub

#End Region

#Region "Public Constructors"

    Public Sub New(ByVal storageFilePath As String)
        If String.IsNullOrEmpty(storageFilePath) Then
            Throw New ArgumentException("storageFilePath is nothing or empty.", "storageFilePath")
        End If

        Me._storageFilePath = storageFilePath
        LoadItems()
    End Sub

#End Region

#Region "Public Methods"

    Public Function ContainsKey(ByVal key As String) As Boolean Implements IPersistentStorage.ContainsKey
        Return Me._dictionary.ContainsKey(key)
    End Function

    Public Function GetValue(ByVal key As String) As String Implements IPersistentStorage.GetValue
        ' Throws KeyNotFoundException for an absent key; GetValueNoThrow returns Nothing instead.
        Return Me._dictionary(key)
    End Function

    Public Function GetValueNoThrow(ByVal key As String) As String Implements IPersistentStorage.GetValueNoThrow
        Dim v As String = Nothing
        ' Nothing is returned both for an absent key and for a key stored with a Nothing value.
        If Not Me._dictionary.TryGetValue(key, v) Then
            Return Nothing
        End If

        Return v
    End Function

    Public Sub SetValue(ByVal key As String, ByVal value As String) Implements IPersistentStorage.SetValue
        ' Adds or replaces in memory only; the file changes on FlushToDisk or on disposal.
        Me._dictionary(key) = value
    End Sub

#End Region

#Region "Public Propertoes"

    Public ReadOnly Property StorageFilePath() As String
        Get
            Return Me._storageFilePath
        End Get
    End Property

#End Region

    Public Sub FlushToDisk() Implements IPersistentStorage.FlushToDisk
        Dim directoryPath = Path.GetDirectoryName(_storageFilePath)
        If Not Directory.Exists(directoryPath) Then
            Directory.CreateDirectory(directoryPath)
        End If

        ' File.Create truncates any previous file, so each flush rewrites the whole dictionary.
        Using output = File.Create(_storageFilePath)
            output.Write(BitConverter.GetBytes(ENCRYPT_SIGNATURE), 0, 4)
            Using cryptKernel = EncryptionManager.CreateEncryptStream(output, System.Security.Cryptography.CryptoStreamMode.Write)
                ' The nested Using blocks close the writer, then the crypto stream, then the file,
                ' so the final encrypted block is written before the file is closed.
                Using writer = New StreamWriter(cryptKernel)
                    writer.Write(JsonConvert.SerializeObject(_dictionary))
                End Using
            End Using
        End Using
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' Disposing writes the current contents to disk.
            FlushToDisk()
        End If

        MyBase.Dispose(disposing)
    End Sub

End Class
