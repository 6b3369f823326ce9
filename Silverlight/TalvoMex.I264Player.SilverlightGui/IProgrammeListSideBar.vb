''' <summary>
''' Exposes a settable movie list source and a read-only category list source.
''' </summary>
Public Interface IProgrammeListSideBar
    Property MovieListDataSource() As Data.MovieListDataSource
    ReadOnly Property CategoryListDataSource() As Data.CategoryListDataSource
End Interface
