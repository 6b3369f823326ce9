' Holds one page of results: the total item count, the page size and that page's items, exposed
' through IDataPage and set only in the constructor.
Namespace Data
    Public Class GenericDataPage(Of T)
        Implements IDataPage(Of T)

        Private _itemCount As Integer
        Private _pageSize As Integer
        Private _list As IEnumerable(Of T)

        ''' <summary>
        ''' Values are stored without checks. ItemCount is not derived from list, and list may be
        ''' Nothing.
        ''' </summary>
        Public Sub New(ByVal itemCount As Integer, ByVal pageSize As Integer, ByVal list As IEnumerable(Of T))
            _itemCount = itemCount
            _pageSize = pageSize
            _list = list
        End Sub

        Public ReadOnly Property ItemCount As Integer Implements IDataPage(Of T).ItemCount
            Get
                Return _itemCount
            End Get
        End Property

        Public ReadOnly Property List As System.Collections.Generic.IEnumerable(Of T) Implements IDataPage(Of T).List
            Get
                Return _list
            End Get
        End Property

        Public ReadOnly Property PageSize As Integer Implements IDataPage(Of T).PageSize
            Get
                Return _pageSize
            End Get
        End Property
    End Class
End Namespace
