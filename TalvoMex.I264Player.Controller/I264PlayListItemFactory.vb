''' <summary>
''' Makes the item of an i264://host[:port]/path?id=... URL: the content server at
''' tcp://host:port/path tells what the movie is (PlayListItem.CreateFromUrl).
''' </summary>
Friend Class I264PlayListItemFactory
    Implements IConcretePlayListItemFactory

    Private ReadOnly _uriParser As New GenericUriParser(GenericUriParserOptions.Default)

    Public Function Create(uri As Uri) As IEnumerable(Of IControllerPlayListItem) Implements IConcretePlayListItemFactory.Create
        Return {PlayListItem.CreateFromUrl(uri)}
    End Function

    Public Function GetPreferredItemIndex(uri As Uri) As Integer Implements IConcretePlayListItemFactory.GetPreferredItemIndex
        Return 0
    End Function

    Public ReadOnly Property UriParser As UriParser Implements IConcretePlayListItemFactory.UriParser
        Get
            Return _uriParser
        End Get
    End Property
End Class
