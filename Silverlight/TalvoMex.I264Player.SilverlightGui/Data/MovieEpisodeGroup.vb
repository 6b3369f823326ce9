' Named group of (display name, id) pairs for one episode entry; ToString returns the name so a
' list control shows it as the item text.
Namespace Data

Public Class MovieEpisodeGroup

    Private _episodeGroupName As String
    Private _individualEpisodeNameIdList As IEnumerable(Of KeyValuePair(Of String, String))

    ''' <summary>
    ''' A null or empty name becomes String.Empty, so EpisodeGroupName is never Nothing; a null pair
    ''' list throws, and the given sequence reference is stored as is.
    ''' </summary>
    Public Sub New(ByVal episodeGroupName As String, ByVal individualEpisodeNameIdList As IEnumerable(Of KeyValuePair(Of String, String)))
        If String.IsNullOrEmpty(episodeGroupName) Then
            episodeGroupName = String.Empty
        End If

        If individualEpisodeNameIdList Is Nothing Then
            Throw New ArgumentNullException("individualEpisodeNameIdList", "individualEpisodeNameIdList is nothing.")
        End If

        _episodeGroupName = episodeGroupName
        _individualEpisodeNameIdList = individualEpisodeNameIdList
    End Sub

    Public Overrides Function ToString() As String
        Return EpisodeGroupName
    End Function

    Public ReadOnly Property EpisodeGroupName As String
        Get
            Return _episodeGroupName
        End Get
    End Property

    Public ReadOnly Property IndividualEpisodeNameIdList As IEnumerable(Of KeyValuePair(Of String, String))
        Get
            Return _individualEpisodeNameIdList
        End Get
    End Property
End Class

End Namespace
