''' <summary>
''' Contract that turns a Uri into controller playlist items, picks a preferred item index for that
''' Uri, and exposes a UriParser.
''' </summary>
Interface IConcretePlayListItemFactory
    Function Create(ByVal uri As Uri) As IEnumerable(Of IControllerPlayListItem)
    Function GetPreferredItemIndex(ByVal uri As Uri) As Integer
    ReadOnly Property UriParser() As UriParser
End Interface
