Imports TalvoMex.I264Player.Common.Interfaces
Imports TalvoMex.I264Player.Common.Interfaces.Components
Imports TalvoMex.I264Player.MediaHost
Imports TalvoMex.I264Player.MediaReceiver

''' <summary>
''' Makes the item of an i264-direct://host[:port]/path URL, a movie served over HTTP at
''' http://host[:port]/path: the player engine reads that URL itself (ExternalUrlMediaHost), so
''' the item receives no data (DummyMediaReceiver).
''' </summary>
Friend Class I264DirectPlayListItemFactory
    Implements IConcretePlayListItemFactory

    Private ReadOnly _uriParser As New GenericUriParser(GenericUriParserOptions.Default)

    Public Function Create(uri As Uri) As IEnumerable(Of IControllerPlayListItem) Implements IConcretePlayListItemFactory.Create
        Dim ub As New UriBuilder(uri)
        ub.Scheme = Uri.UriSchemeHttp
        If uri.IsDefaultPort Then
            ub.Port = -1
        End If
        Dim httpUrl = ub.Uri.AbsoluteUri

        Dim item As New PlayListItem(uri.OriginalString, IO.Path.GetFileName(ub.Uri.LocalPath), GetType(DummyMediaReceiver), httpUrl, Nothing)
        item.MediaHostFactory = New ExternalUrlMediaHostFactory(httpUrl)
        Return {item}
    End Function

    Public Function GetPreferredItemIndex(uri As Uri) As Integer Implements IConcretePlayListItemFactory.GetPreferredItemIndex
        Return 0
    End Function

    Public ReadOnly Property UriParser As UriParser Implements IConcretePlayListItemFactory.UriParser
        Get
            Return _uriParser
        End Get
    End Property

    ''' <summary>
    ''' Travels with the item to the service host, where it makes the media host.
    ''' </summary>
    <Serializable()> _
    Private Class ExternalUrlMediaHostFactory
        Implements IFactory(Of IMediaHost)

        Private ReadOnly _url As String

        Public Sub New(url As String)
            _url = url
        End Sub

        Public Function CreateObject() As IMediaHost Implements IFactory(Of IMediaHost).CreateObject
            Return New ExternalUrlMediaHost(_url)
        End Function
    End Class
End Class
