Imports System.IO
Imports TalvoMex.I264Player.Common.Interfaces
Imports TalvoMex.I264Player.MediaReceiver
Imports TalvoMex.I264Player.Remoting

''' <summary>
''' Makes the item of an i264-local:///path URL, where path is the file's path as written (the
''' form of the file association and the GUI). A saved movie (the FileAssociationExtension) is
''' read by PlayListItemSerializer in the service host and keeps this URL; any other file is
''' played as it is.
''' </summary>
Friend Class I264LocalPlayListItemFactory
    Implements IConcretePlayListItemFactory

    Private ReadOnly _uriParser As New GenericUriParser(GenericUriParserOptions.AllowEmptyAuthority)

    Public Function Create(uri As Uri) As IEnumerable(Of IControllerPlayListItem) Implements IConcretePlayListItemFactory.Create
        Dim filePath = uri.OriginalString.Substring(uri.Scheme.Length + ":///".Length)
        If Not File.Exists(filePath) Then
            Throw New FileNotFoundException("The movie file doesn't exist.", filePath)
        End If

        If String.Equals(Path.GetExtension(filePath), My.Resources.FileAssociationExtension, StringComparison.InvariantCultureIgnoreCase) Then
            Using deserializer = RemotePlayerComponentFactory.CreateComponent(Of IRemoteFunction, RemotePlayListItemDeserializer)()
                Dim item = CType(deserializer.Invoke(filePath), IControllerPlayListItem)
                item.ChangeUrl(uri.OriginalString)
                Return {item}
            End Using
        End If

        Return {New PlayListItem(uri.OriginalString, Path.GetFileName(filePath), GetType(LocalFileMediaReceiver), filePath, Nothing)}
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
