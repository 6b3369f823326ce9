' Immutable record for one page of a movie listing: the total item count, the page size, the
' page's items and a minimum and maximum rating. It implements IDataPage so a paged provider can
' read the count, size and list; the rating bounds sit outside that interface and reach only code
' typed to this class.
Namespace Data
Public Class MovieListJson
    Implements Data.IDataPage(Of MovieItem)

    Private _itemCount As Integer
    Private _pageSize As Integer
    Private _ratingMinimum As Double
    Private _ratingMaximum As Double
    Private _list As IEnumerable(Of MovieItem)

    ''' <summary>
    ''' Values are stored unchecked, so the list may be Nothing and the counts may be zero.
    ''' </summary>
    Public Sub New(ByVal itemCount As Integer, ByVal pageSize As Integer, ByVal ratingMinimum As Double, ByVal ratingMaximum As Double, ByVal list As IEnumerable(Of MovieItem))
        _itemCount = itemCount
        _pageSize = pageSize
        _ratingMinimum = ratingMinimum
        _ratingMaximum = ratingMaximum
        _list = list
    End Sub

    Public ReadOnly Property ItemCount As Integer Implements IDataPage(Of MovieItem).ItemCount
        Get
            Return _itemCount
        End Get
    End Property

    Public ReadOnly Property PageSize As Integer Implements IDataPage(Of MovieItem).PageSize
        Get
            Return _pageSize
        End Get
    End Property

    Public ReadOnly Property RatingMinimum As Double
        Get
            Return _ratingMinimum
        End Get
    End Property

    Public ReadOnly Property RatingMaximum As Double
        Get
            Return _ratingMaximum
        End Get
    End Property

    Public ReadOnly Property List As IEnumerable(Of MovieItem) Implements IDataPage(Of MovieItem).List
        Get
            Return _list
        End Get
    End Property
End Class
End Namespace
