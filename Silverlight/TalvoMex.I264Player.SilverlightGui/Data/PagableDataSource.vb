' Presents one page at a time of items from an IPagableDataProvider as a bindable paged collection
' view. MoveToPage checks the index, then MoveToPageInternal raises PageChanging and asks the
' provider for the page. The provider either returns it at once or later through its
' LoadPageDataCompleted event. CompletePageMove then sets the index and hands the items to an
' AsyncCollectionFiller, which works with _dataPage. For a real page, PageChanged is raised only
' when that filler reports FillComplete, and IsPageChanging stays true until then. The module at
' the end lets registered sources clear their caches through one shared notification name.
Imports System.ComponentModel
Imports System.Collections.Specialized
Imports System.Collections.ObjectModel
Imports System.Windows.Threading

Namespace Data
Public Class PagableDataSource(Of T)
  Implements IPagedCollectionView
  Implements INotifyCollectionChanged
  Implements INotifyPropertyChanged
  Implements IEnumerable(Of T)
  Implements IUsesCache

#Region "Properties"
  Private _dataProviderNotifier As New ChangeNotifier(Of IPagableDataProvider(Of T))

  ''' <summary>
  ''' Setting a provider moves to its first page; clearing it zeroes the item count and empties the
  ''' page, with index -1 when there is no page size and 0 otherwise.
  ''' </summary>
  Public Property DataProvider As IPagableDataProvider(Of T)
    Get
      Return _dataProviderNotifier.Value
    End Get
    Set(value As IPagableDataProvider(Of T))
      _dataProviderNotifier.Value = value
      ' Assigning the WithEvents field moves the Handles subscriptions from the old provider to
      ' the new one, so only the current provider's events reach this object.
      _dataProvider = value
      If value Is Nothing Then
        _itemCount.Value = 0
        _pageIndex.Value = If(PageSize = 0, -1, 0)
        SetDataPageAsync(Nothing)
      Else
        MoveToFirstPage()
      End If
    End Set
  End Property

  Private WithEvents _dataProvider As IPagableDataProvider(Of T)

  ''' <summary>
  ''' Tells the underlying data-provider to the clear the cached data.
  ''' </summary>
  Public Sub ClearCache() Implements IUsesCache.ClearCache
    ' Without a provider there is nothing to clear; otherwise the cache is dropped and page 0 is
    ' reloaded through MoveToPageInternal, which skips MoveToPage's range checks.
    If DataProvider Is Nothing Then Exit Sub
    Debug.WriteLine("ClearCache")
    DataProvider.ClearCache()
    MoveToPageInternal(0)
  End Sub

  ''' <summary>
  ''' Stopping and dropping the previous filler before the page is cleared keeps an earlier fill
  ''' from running on into a new page; setting the WithEvents field to Nothing also detaches its
  ''' FillComplete handler.
  ''' </summary>
  Private Sub StopFiller()
    If _dataPageFiller IsNot Nothing Then
      _dataPageFiller.Stop()
      _dataPageFiller = Nothing
    End If
  End Sub

  Private Sub SetDataPageAsync(dataPage As IEnumerable(Of T))
    StopFiller()
    _dataPage.Clear()
    ' A Nothing page leaves the collection empty and starts no filler, so no FillComplete follows.
    If dataPage IsNot Nothing Then
      ' The filler gets the target collection and a dispatcher synchronization context; its
      ' FillComplete event is what finishes a page move.
      _dataPageFiller = New AsyncCollectionFiller(Of T)(_dataPage, New DispatcherSynchronizationContext)
      _dataPageFiller.Start(dataPage)
    End If
  End Sub
#End Region

#Region "IPagableCollectionView Members"
  Public ReadOnly Property CanChangePage As Boolean Implements IPagedCollectionView.CanChangePage
    Get
      Return (DataProvider IsNot Nothing)
    End Get
  End Property

  Private _isLoadingDataFromServer As New ChangeNotifier(Of Boolean)
  Public Property IsLoadingDataFromServer As Boolean
    Get
      Return _isLoadingDataFromServer
    End Get
    Private Set(value As Boolean)
      _isLoadingDataFromServer.Value = value
    End Set
  End Property

  Private _isPageChanging As New ChangeNotifier(Of Boolean)
  Public ReadOnly Property IsPageChanging As Boolean Implements IPagedCollectionView.IsPageChanging
    Get
      Return _isPageChanging
    End Get
  End Property

  ''' <summary>
  ''' TotalItemCount and PageCount are both computed from this count, so their names are handed to
  ''' the notifier along with ItemCount.
  ''' </summary>
  Private _itemCount As New MultiplePropertyChangeNotifier(Of Integer)(Me, {"ItemCount", "TotalItemCount", "PageCount"})

  Public ReadOnly Property ItemCount As Integer Implements IPagedCollectionView.ItemCount
    Get
      Return _itemCount
    End Get
  End Property

  Private Sub SetItemCount(value As Integer)
    ' A provider reporting a negative count makes this throw from inside the
    ' GotItemCountAndDefaultPageSize handler.
    If value < 0 Then
      Throw New ArgumentException("value must not be less than zero.")
    End If
    _itemCount.Value = value
  End Sub


  Public Function MoveToFirstPage() As Boolean Implements IPagedCollectionView.MoveToFirstPage
    Return MoveToPage(0)
  End Function

  Public Function MoveToLastPage() As Boolean Implements IPagedCollectionView.MoveToLastPage
    Return MoveToPage(Me.PageCount - 1)
  End Function

  Public Function MoveToNextPage() As Boolean Implements IPagedCollectionView.MoveToNextPage
    Return MoveToPage(Me.PageIndex + 1)
  End Function

  ''' <summary>
  ''' Makes no index or provider checks, so callers must pass -1 or have a provider set.
  ''' </summary>
  Private Function MoveToPageInternal(pageIndex As Integer) As Boolean
    Dim ea As New PageChangingEventArgs(pageIndex)
    RaiseEvent PageChanging(Me, ea)
    If ea.Cancel Then
      Debug.WriteLine("MoveToPageInternal({0}): Cancelled", pageIndex)
      Return False
    End If

    ' Past this point the move can't be cancelled; any previous fill is stopped and the loading
    ' flag reset.
    _isPageChanging.Value = True

    StopFiller()
    IsLoadingDataFromServer = False

    ' Index -1 means no page: the collection is emptied and PageChanged is raised right away,
    ' since no filler will run to raise it.
    If pageIndex = -1 Then
      CompletePageMove(pageIndex, Nothing)
      _isPageChanging.Value = False
      RaiseEvent PageChanged(Me, EventArgs.Empty)
      Return True
    End If

    ' When the provider returns Nothing it is loading in the background: the method returns False,
    ' IsPageChanging stays true, and _dataProvider_LoadPageDataCompleted completes the move later.
    Dim newDataPage = DataProvider.GetOrAsyncLoadPageData(pageIndex)
    If newDataPage Is Nothing Then
      IsLoadingDataFromServer = True
      Return False
    End If
    CompletePageMove(pageIndex, newDataPage)
    Return True
  End Function

  ''' <summary>
  ''' With 45 items at 20 per page, PageCount is 3, so MoveToPage(3) returns False, as does
  ''' MoveToPage(1) while already on page 1. Index 0 is exempt from both checks and is reloaded even
  ''' when current; -1 passes only with a page size of 0.
  ''' </summary>
  Public Function MoveToPage(pageIndex As Integer) As Boolean Implements IPagedCollectionView.MoveToPage
    If pageIndex < -1 Then Return False
    If pageIndex = -1 AndAlso Me.PageSize > 0 Then Return False
    If pageIndex > 0 AndAlso (pageIndex >= Me.PageCount OrElse Me.PageIndex = pageIndex) Then Return False

    If pageIndex >= 0 AndAlso DataProvider Is Nothing Then
      Return False
    End If
    Return MoveToPageInternal(pageIndex)
  End Function

  Public Function MoveToPreviousPage() As Boolean Implements IPagedCollectionView.MoveToPreviousPage
    Return MoveToPage(Me.PageIndex - 1)
  End Function

  Private Sub CompletePageMove(ByVal pageIndex As Integer, newDataPage As IEnumerable(Of T))
    _pageIndex.Value = pageIndex
    SetDataPageAsync(newDataPage)
  End Sub

  Private WithEvents _dataPageFiller As AsyncCollectionFiller(Of T)

  ''' <summary>
  ''' Runs once the filler is done with the page, ending the page change begun in
  ''' MoveToPageInternal.
  ''' </summary>
  Private Sub _dataPageFiller_FillComplete(sender As Object, e As EventArgs) Handles _dataPageFiller.FillComplete
    _isPageChanging.Value = False
    RaiseEvent PageChanged(Me, EventArgs.Empty)
  End Sub

  Public Event PageChanged As EventHandler(Of EventArgs) Implements IPagedCollectionView.PageChanged
  Private _pageIndex As New ChangeNotifier(Of Integer)

  Public ReadOnly Property PageIndex As Integer Implements IPagedCollectionView.PageIndex
    Get
      Return _pageIndex
    End Get
  End Property

  Public Event PageChanging As EventHandler(Of PageChangingEventArgs) Implements IPagedCollectionView.PageChanging
  ''' <summary>
  ''' Rounds up so a partial last page counts: 41 items at 20 per page gives Ceiling(2.05) = 3. With
  ''' no items or no page size there are no pages.
  ''' </summary>
  Public ReadOnly Property PageCount As Integer
    Get
      If Me.TotalItemCount <= 0 Then Return 0
      If Me.PageSize <= 0 Then Return 0
      Return Math.Max(1, CInt(System.Math.Ceiling(CType(Me.ItemCount, Double) / Me.PageSize)))
    End Get
  End Property

  ''' <summary>
  ''' Without a provider the size is not stored; only the page index changes and the getter keeps
  ''' returning 0. With a provider the size is passed on and announced, but the current page is not
  ''' reloaded.
  ''' </summary>
  Public Property PageSize As Integer Implements IPagedCollectionView.PageSize
    Get
      If DataProvider Is Nothing Then Return 0
      Return DataProvider.PageSize
    End Get
    Set(value As Integer)
      If value < 0 Then
        Throw New ArgumentException("value must not be less than zero.")
      End If
      If DataProvider Is Nothing Then
        _pageIndex.Value = If(value = 0, -1, 0)
      Else
        DataProvider.PageSize = value
        OnPageSizeChanged()
      End If
    End Set
  End Property


  Private Sub OnPageSizeChanged()
    OnPropertyChanged("PageSize")
  End Sub

  Public ReadOnly Property TotalItemCount As Integer Implements IPagedCollectionView.TotalItemCount
    Get
      Return Me.ItemCount
    End Get
  End Property

#End Region

#Region "Collection Property"
  Private _dataPage As ObservableCollection(Of T)
  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
    ' Falls back to an empty sequence when no page collection exists.
    If _dataPage Is Nothing Then Return System.Linq.Enumerable.Empty(Of T)().GetEnumerator()
    Return _dataPage.GetEnumerator
  End Function

  Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
    Return GetEnumerator()
  End Function

  ''' <summary>
  ''' Subscriptions go straight to the page collection, so listeners see its own change
  ''' notifications; this class never raises the event itself.
  ''' </summary>
  Public Custom Event CollectionChanged As NotifyCollectionChangedEventHandler Implements INotifyCollectionChanged.CollectionChanged
    AddHandler(value As NotifyCollectionChangedEventHandler)
      AddHandler _dataPage.CollectionChanged, value
    End AddHandler
    RemoveHandler(value As NotifyCollectionChangedEventHandler)
      RemoveHandler _dataPage.CollectionChanged, value
    End RemoveHandler
    RaiseEvent(sender As Object, e As NotifyCollectionChangedEventArgs)
      Debug.Assert(False)
    End RaiseEvent
  End Event
#End Region

#Region "DataProvider"
  ''' <summary>
  ''' The count is stored, which throws for a negative value, and PageSize is announced so bindings
  ''' reread it from the provider.
  ''' </summary>
  Private Sub _dataProvider_GotItemCountAndDefaultPageSize(sender As Object, e As EventArgs) Handles _dataProvider.GotItemCountAndDefaultPageSize
    SetItemCount(_dataProvider.ItemCount)
    OnPageSizeChanged()
  End Sub

  ''' <summary>
  ''' Only a load still awaited is applied; a move to -1 or to a page served at once resets the flag
  ''' first, so such a late result is dropped. The page index comes from the event.
  ''' </summary>
  Private Sub _dataProvider_LoadPageDataCompleted(sender As Object, e As PagableDataProviderLoadDataCompletedEventArgs(Of T)) Handles _dataProvider.LoadPageDataCompleted
    If Me.IsLoadingDataFromServer = False Then
      Exit Sub
    End If
    Me.IsLoadingDataFromServer = False
    CompletePageMove(e.PageIndex, e.Data)
  End Sub

#End Region

  Protected Sub OnPropertyChanged(propertyName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
  End Sub
End Class

''' <summary>
''' RegisterCacheClearNotification subscribes an IUsesCache object under the shared name with a
''' handler calling its ClearCache; ClearAllCache sends that name so each registered object runs
''' ClearCache.
''' </summary>
Public Module PagableDataSourceCacheExtensions
  Public ReadOnly CACHE_CLEAR_NOTIFICATION_NAME As String = "PagableDataSource_ClearCacheNotification"
  Public Sub RegisterCacheClearNotification(inst As IUsesCache)
    If inst Is Nothing Then
      Throw New ArgumentNullException("inst", "inst is nothing.")
    End If
    BroadcastNotification.RegisterWeak(CACHE_CLEAR_NOTIFICATION_NAME, inst, Sub(i As IUsesCache, s As String) i.ClearCache())
  End Sub

  Public Sub ClearAllCache()
    BroadcastNotification.SendNotification(CACHE_CLEAR_NOTIFICATION_NAME)
  End Sub

End Module
End Namespace
