' Holds a movie's description, URL template and episode ids, and builds the episode entries a
' combo box shows whenever the id list is assigned. Assigning EpisodeIdList rebuilds Episodes from
' scratch: several ids give a "play all" entry followed by one entry per id, and one id gives a
' single unnamed entry. IsMultiEpisode and EpisodeComboBoxSelectedIndex only read or track that
' derived list.
Namespace Data

Public Class MovieDetails
    Private _description As String
    Private _episodeIdList As IEnumerable(Of String)
    Private _episodes As List(Of MovieEpisodeGroup)
    Private _selectedIndex As Integer

    Private _urlTemplate As String

    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)

            _description = value
        End Set
    End Property

    Public Property EpisodeIdList() As IEnumerable(Of String)
        Get
            Return _episodeIdList
        End Get
        Set(ByVal value As IEnumerable(Of String))

            _episodeIdList = value

            ' Assigning Nothing also clears Episodes, so IsMultiEpisode then reports False.
            If value Is Nothing Then
                _episodes = Nothing
            Else
                _episodes = New List(Of MovieEpisodeGroup)

                Select Case value.Count
                    Case Is > 1

                        ' Each id is paired with a display name formatted from the resource string
                        ' with a 1-based number, so the third id is formatted with 3.
                        Dim individualEpisodeItems =
                            value.Select(Function(id As String, index As Integer) _
                                         New KeyValuePair(Of String, String)( _
                                             String.Format(My.Resources.Strings.Data_MovieEpisodeDisplayName_EpisodeN, index + 1), id)).ToList

                        ' The play-all entry carries every pair, so three ids give four entries:
                        ' play all first, then one per episode, which keeps combo box index 0 on
                        ' play all.
                        _episodes.Add(New MovieEpisodeGroup(My.Resources.Strings.Data_MovieEpisodeDisplayName_PlayAll, individualEpisodeItems))
                        _episodes.AddRange(individualEpisodeItems.Select(Function(pair As KeyValuePair(Of String, String)) New MovieEpisodeGroup(pair.Key, pair.Value)))

                    Case 1

                        ' One id gives a single unnamed entry; an empty list matches no case and
                        ' leaves Episodes empty.
                        _episodes.Add(New MovieEpisodeGroup("", value.Single))
                End Select
            End If
        End Set
    End Property

    Public ReadOnly Property Episodes() As IEnumerable(Of MovieEpisodeGroup)
        Get
            Return _episodes
        End Get
    End Property

    ''' <summary>
    ''' Only the several-id case yields more than one entry, so this is True exactly when play all
    ''' was added.
    ''' </summary>
    Public ReadOnly Property IsMultiEpisode() As Boolean
        Get
            If _episodes Is Nothing Then
                Return False
            Else
                Return _episodes.Count > 1
            End If
        End Get
    End Property

    Public Property UrlTemplate() As String
        Get
            Return _urlTemplate
        End Get
        Set(ByVal value As String)

            _urlTemplate = value
        End Set
    End Property

    Public Property EpisodeComboBoxSelectedIndex As Integer
        Get
            Return _selectedIndex
        End Get
        Set(ByVal value As Integer)
            ' A combo box reports -1 when nothing is selected; that is stored as 0 so the first
            ' entry stays chosen.
            If value = -1 Then
                value = 0
            End If

            _selectedIndex = value
        End Set
    End Property
End Class

End Namespace
