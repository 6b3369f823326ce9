' Movie-list provider built on PagableDataProvider. Its shared GetOrCreate overloads build a
' provider from a URL template or from a sub-category, and it adjusts each downloaded MovieItem
' before use.
Imports Newtonsoft

Namespace Data
    Public Class DefaultMovieListDataProvider
        Inherits PagableDataProvider(Of MovieItem, MovieListJson)

        Public Sub New(ByVal urlTemplate As String, ByVal title As String)
            MyBase.New(urlTemplate, title)

        End Sub

        Public Shared Function GetOrCreate(ByVal urlTemplate As String, ByVal title As String) As IPagableDataProvider(Of MovieItem)
            If String.IsNullOrEmpty(urlTemplate) Then
                Throw New ArgumentException("urlTemplate is nothing or empty.", "urlTemplate")
            End If

            If String.IsNullOrEmpty(title) Then
                Throw New ArgumentException("title is nothing or empty.", "title")
            End If

            ' Passes the template and a lambda that constructs a new provider to the base
            ' GetOrCreate.
            Return PagableDataProvider(Of MovieItem, MovieListJson).GetOrCreate(urlTemplate, _
                               Function() New DefaultMovieListDataProvider(urlTemplate, title))
        End Function

        Public Shared Function GetOrCreate(ByVal subCategory As SubCategory) As IPagableDataProvider(Of MovieItem)
            If subCategory Is Nothing Then Return Nothing

            ' ListUrlTemplate "list?c={0}&p={1}" with ID 5 becomes "list?c=5&p={0}", which leaves
            ' a slot to fill in later.
            Dim url As String = String.Format(subCategory.ListUrlTemplate, subCategory.ID, "{0}")
            Dim title As String = subCategory.Name

            Return GetOrCreate(url, title)
        End Function

        Protected Overrides Sub PostprocessItem(ByVal item As MovieItem)
            MyBase.PostprocessItem(item)

            item.Actors = item.Actors.ToList
            ' Cubes the rating and divides by 100: 10 becomes 10, and 5 becomes 1.25.
            item.UserRating = (item.UserRating) ^ 3 / 100

        End Sub
    End Class
End Namespace
