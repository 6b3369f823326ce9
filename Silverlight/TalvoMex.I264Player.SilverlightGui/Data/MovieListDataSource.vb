' Paged data source specialised for MovieItem, adding no members.
Namespace Data

Public Class MovieListDataSource
    Inherits PagableDataSource(Of MovieItem)
End Class

End Namespace
