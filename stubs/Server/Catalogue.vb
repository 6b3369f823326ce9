' Part of the content server's stand-in (see Program.vb): the catalogue, read from the movie
' folder. Each file is a movie, named by its file name without extension and dated by its last
' write time.
Public Class Catalogue
    Private Const LatestCount As Integer = 10

    Private ReadOnly _folder As String

    Public Sub New(ByVal folder As String)
        _folder = folder
    End Sub

    Public Function GetLatestMovies() As IEnumerable(Of Object)
        Return New DirectoryInfo(_folder).GetFiles().
            OrderByDescending(Function(file) file.LastWriteTimeUtc).
            Take(LatestCount).
            Select(Function(file) New With {
                       .Name = Path.GetFileNameWithoutExtension(file.Name),
                       .Timestamp = New DateTimeOffset(file.LastWriteTimeUtc).ToUnixTimeSeconds()}).
            ToList()
    End Function
End Class
