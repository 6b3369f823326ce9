' Declares page-by-page data access that returns or asynchronously loads a page's items, plus
' resetting the page size and clearing the cache.
Namespace Data
    Public Interface IPagableDataProvider(Of T)
        Inherits IUsesCache
        Sub ResetPageSize()
        Function GetOrAsyncLoadPageData(ByVal page As Integer) As IEnumerable(Of T)
    End Interface
End Namespace
