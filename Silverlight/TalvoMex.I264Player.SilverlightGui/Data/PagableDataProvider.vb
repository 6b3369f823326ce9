' Loads a paged list over the network one page at a time and caches the pages for each provider,
' while the providers themselves are cached per URL template. GetOrAsyncLoadPageData returns a
' cached page, or else starts a download and returns Nothing. When that download finishes,
' OnDownloadComplete takes the item count and default page size from the first response,
' post-processes the items, stores the page and raises LoadPageDataCompleted, so callers that
' receive Nothing should wait for the event with the matching PageIndex. Setting PageSize,
' ResetPageSize and ClearCache all discard cached pages, so those pages are downloaded again.
Namespace Data

''' <summary>
''' Shorthand that fixes the page type to GenericDataPage(Of T).
''' </summary>
Public Class PagableDataProvider(Of T)
    Inherits PagableDataProvider(Of T, GenericDataPage(Of T))

    Protected Sub New(ByVal urlTemplate As String, ByVal title As String)
        MyBase.New(urlTemplate, title)
    End Sub
End Class

Public Class PagableDataProvider(Of T, TPageType As IDataPage(Of T))
    Implements IPagableDataProvider(Of T)

    ''' <summary>
    ''' Shared statics are separate for each T and TPageType combination, so each closed type has
    ''' its own cache keyed only by URL template.
    ''' </summary>
    Private Shared ReadOnly _providerCache As New Dictionary(Of String, IPagableDataProvider(Of T))

    Public Shared Function CreateWithoutCaching(ByVal urlTemplate As String, ByVal title As String) As IPagableDataProvider(Of T)
        Dim value As New PagableDataProvider(Of T, TPageType)(urlTemplate, title)
        Return DirectCast(value, IPagableDataProvider(Of T))
    End Function

    ''' <summary>
    ''' The title is used only when the template misses the cache; a later call with the same
    ''' template and another title returns the first provider.
    ''' </summary>
    Public Shared Function GetOrCreate(ByVal urlTemplate As String, ByVal title As String) As IPagableDataProvider(Of T)
        Return GetOrCreate(urlTemplate, Function() CreateWithoutCaching(urlTemplate, title))
    End Function

    ''' <summary>
    ''' The creator runs only on a miss, and its result is cached under the template for every later
    ''' call.
    ''' </summary>
    Public Shared Function GetOrCreate(ByVal urlTemplate As String, ByVal creator As Func(Of IPagableDataProvider(Of T))) As IPagableDataProvider(Of T)
        Dim value As IPagableDataProvider(Of T) = Nothing
        If _providerCache.TryGetValue(urlTemplate, value) Then
            Return value
        End If

        value = creator.Invoke()
        _providerCache.Add(urlTemplate, value)
        Return value
    End Function

    Protected Sub New(ByVal urlTemplate As String, ByVal title As String)
        If String.IsNullOrEmpty(urlTemplate) Then
            Throw New ArgumentException("urlTemplate is nothing or empty.", "urlTemplate")
        End If

        If String.IsNullOrEmpty(title) Then
            Throw New ArgumentException("title is nothing or empty.", "title")
        End If

        _urlTemplate = urlTemplate
        _title = title

        RegisterCacheClearNotification(Me)
    End Sub


    Private _defaultPageSize As Integer
    Private _pageSize As Integer?

    Public ReadOnly Property IsItemCountKnown As Boolean
        Get
            Return _isItemCountKnown
        End Get
    End Property
    Private _isItemCountKnown As Boolean
    Private _itemCount As Integer

    Public ReadOnly Property ItemCount As Integer
        Get
            Return _itemCount
        End Get
    End Property

    ''' <summary>
    ''' Returns the explicit size if one is set, otherwise the default from the first response,
    ''' which stays 0 until a response arrives.
    ''' </summary>
    Public Property PageSize As Integer
        Get
            Return If(_pageSize, _defaultPageSize)
        End Get
        Set(value As Integer)
            ' Cached pages were fetched under the old size, so they are dropped and every page
            ' downloads again.
            _pageSize = value
            _pageCache = Nothing
        End Set
    End Property

    Public Sub ResetPageSize() Implements IPagableDataProvider(Of T).ResetPageSize
        _pageSize = Nothing
        _pageCache = Nothing
    End Sub

    Private _pageCache As Dictionary(Of Integer, IEnumerable(Of T))
    Private _activeDownloaders As New List(Of JsonObjectDownloader(Of TPageType))
    Private _urlTemplate As String
    Private _title As String


    ''' <summary>
    ''' Per-item hook for subclasses; the default does nothing.
    ''' </summary>
    Protected Overridable Sub PostprocessItem(item As T)
    End Sub

    ''' <summary>
    ''' Runs before the page is cached and the event raised, so both already see post-processed
    ''' items.
    ''' </summary>
    Protected Overridable Sub PostprocessEventArgs(e As JsonObjectDownloadCompleteEventArgs(Of TPageType))
        For Each item In e.Object.List
            PostprocessItem(item)
        Next
    End Sub

    Private Sub OnDownloadComplete(ByVal sender As Object, ByVal e As JsonObjectDownloadCompleteEventArgs(Of TPageType))
        Debug.WriteLine("OnDownloadComplete: {0}", e.UserState)

        Dim downloader = DirectCast(sender, JsonObjectDownloader(Of TPageType))
        ' The handler is detached and the downloader released before the error check, so a failed
        ' download is not left registered.
        RemoveHandler downloader.DownloadComplete, AddressOf OnDownloadComplete
        _activeDownloaders.Remove(downloader)

        ' The exception is rethrown from the completion handler, and the page is not cached, so a
        ' later request downloads it again.
        If e.Exception IsNot Nothing Then
            Debug.Assert(False, e.Exception.ToString)
            Throw e.Exception
        End If

        Debug.Assert(e.Object IsNot Nothing)

        ' Only the first successful response sets the count and default size; later values are
        ' ignored, and neither ResetPageSize nor ClearCache resets them.
        If Not Me.IsItemCountKnown Then
            _itemCount = e.Object.ItemCount
            _defaultPageSize = e.Object.PageSize
            _isItemCountKnown = True
            RaiseEvent GotItemCountAndDefaultPageSize(Me, EventArgs.Empty)
        End If

        PostprocessEventArgs(e)

        If _pageCache Is Nothing Then
            ' VB "/" divides as Double, so 95 items at page size 20 give Ceiling(4.75) = 5 as the
            ' initial capacity.
            _pageCache = New Dictionary(Of Integer, IEnumerable(Of T))(
            CInt(Math.Ceiling(e.Object.ItemCount / Me.PageSize)))
        End If
        ' The page number comes from the UserState set at request time, so responses arriving out
        ' of order still fill the right slot.
        Dim page = CInt(downloader.UserState)
        ' The indexer overwrites any earlier entry, e.g. when two requests for the same page were
        ' in flight.
        _pageCache(page) = e.Object.List
        RaiseEvent LoadPageDataCompleted(Me, New PagableDataProviderLoadDataCompletedEventArgs(Of T)(page, e.Object.List))
    End Sub

    Public Function GetOrAsyncLoadPageData(ByVal page As Integer) As System.Collections.Generic.IEnumerable(Of T) Implements IPagableDataProvider(Of T).GetOrAsyncLoadPageData
        Debug.WriteLine("GetOrAsyncLoadPageData: {0}", page)

        ' An uncached page starts a new download on every call, so repeated calls before
        ' completion each issue another request.
        If _pageCache IsNot Nothing AndAlso _pageCache.ContainsKey(page) Then
            Return _pageCache(page)
        End If

        ' The page number fills placeholder {0} in the template; the page size is not put into the
        ' URL.
        Dim downloader As New JsonObjectDownloader(Of TPageType)(String.Format(_urlTemplate, page))
        AddHandler downloader.DownloadComplete, AddressOf OnDownloadComplete
        downloader.UserState = page
        downloader.Start()
        ' The list holds each downloader until OnDownloadComplete removes it.
        _activeDownloaders.Add(downloader)

        ' Nothing means the page is pending; its data arrives only through LoadPageDataCompleted.
        Return Nothing
    End Function

    Public Event LoadPageDataCompleted As EventHandler(Of PagableDataProviderLoadDataCompletedEventArgs(Of T))

    Public Event GotItemCountAndDefaultPageSize As EventHandler

    Public ReadOnly Property Title As String
        Get
            Return _title
        End Get
    End Property

    ''' <summary>
    ''' Only the pages are dropped; the item count and the default page size are kept.
    ''' </summary>
    Public Sub ClearCache() Implements IUsesCache.ClearCache
        If _pageCache Is Nothing Then Return

        _pageCache = Nothing
    End Sub
End Class

''' <summary>
''' Carries the page number and the items of one completed page load to LoadPageDataCompleted
''' handlers.
''' </summary>
Public Class PagableDataProviderLoadDataCompletedEventArgs(Of T)
    Inherits EventArgs

    Private _pageIndex As Integer
    Private _data As IEnumerable(Of T)

    Public Sub New(ByVal pageIndex As Integer, ByVal data As IEnumerable(Of T))
        _pageIndex = pageIndex
        _data = data
    End Sub

    Public ReadOnly Property PageIndex As Integer
        Get
            Return _pageIndex
        End Get
    End Property

    Public ReadOnly Property Data As IEnumerable(Of T)
        Get
            Return _data
        End Get
    End Property
End Class

End Namespace
