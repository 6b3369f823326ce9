''' <summary>
''' Adds a settable movie list data source to a type that has a side bar.
''' </summary>
Public Interface IProgrammeListPage
    Inherits IHasSideBar
    Property DataSource() As Data.MovieListDataSource
End Interface
