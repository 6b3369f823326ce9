' Part of the content server's stand-in (see Program.vb): the catalogue, read from the movie
' folder. Each file is a movie, named by its file name without extension and dated by its last
' write time. The folder's catalogue.json (read anew on each request) says what the player gets:
'   { "movies": { "<id>": { "displayName": ..., "receiverTypeName": ..., "receiverInitData": ...,
'                           "requiredMinimumVersion": "1.0", "latestVersion": "1.0",
'                           "trialModeParameters": { "isEnabled": true, "minutesLimit": 0.5 } } },
'     "update": { "version": "1.1", "receiverTypeName": ..., "initData": ... } }
' An init data string that names a file in the folder is handed on as that file's full path.
Imports Newtonsoft.Json
Imports TalvoMex.I264Server.ClientInterfaces

Public Class Catalogue
    Private Const LatestCount As Integer = 10
    Public Const FileName As String = "catalogue.json"

    Private ReadOnly _folder As String

    Public Sub New(ByVal folder As String)
        _folder = folder
    End Sub

    Public Function GetLatestMovies() As IEnumerable(Of Object)
        Return New DirectoryInfo(_folder).GetFiles().
            Where(Function(file) file.Name <> FileName).
            OrderByDescending(Function(file) file.LastWriteTimeUtc).
            Take(LatestCount).
            Select(Function(file) New With {
                       .Name = Path.GetFileNameWithoutExtension(file.Name),
                       .Timestamp = New DateTimeOffset(file.LastWriteTimeUtc).ToUnixTimeSeconds()}).
            ToList()
    End Function

    ''' <summary>The catalogue's entry for <paramref name="id"/>; Nothing for an unknown id.</summary>
    Public Function GetMovie(ByVal id As String) As ClientInitializationData2
        Dim movie As ClientInitializationData2 = Nothing
        If Not Read().Movies.TryGetValue(id, movie) Then Return Nothing
        movie.ReceiverInitData = InFolder(movie.ReceiverInitData)
        Return movie
    End Function

    ''' <summary>The update package the catalogue holds; Nothing when it holds none.</summary>
    Public Function GetUpdate() As UpdateData
        Dim update As UpdateData = Read().Update
        If update IsNot Nothing Then update.InitData = InFolder(update.InitData)
        Return update
    End Function

    Private Function Read() As CatalogueFile
        Dim catalogue = JsonConvert.DeserializeObject(Of CatalogueFile)(File.ReadAllText(Path.Combine(_folder, FileName)))
        If catalogue.Movies Is Nothing Then catalogue.Movies = New Dictionary(Of String, ClientInitializationData2)
        Return catalogue
    End Function

    Private Function InFolder(ByVal initData As Object) As Object
        Dim name = TryCast(initData, String)
        If name IsNot Nothing AndAlso File.Exists(Path.Combine(_folder, name)) Then Return Path.Combine(_folder, name)
        Return initData
    End Function

    Private Class CatalogueFile
        Public Property Movies As Dictionary(Of String, ClientInitializationData2)
        Public Property Update As UpdateData
    End Class
End Class
