Imports TalvoMex.I264Player.SilverlightGui.PlayListServices
Imports TalvoMex.I264Player.SilverlightGui.WebUtils
Imports TalvoMex.I264Player.SilverlightGui.My.Resources
Imports Newtonsoft.Json
Imports TalvoMex.I264Player.SilverlightGui.Profile

''' <summary>
''' Pairs a played item with the local time at which Add recorded it; the class does not override
''' Equals, so list lookups such as Contains compare instances by reference.
''' </summary>
Public Class WatchHistoryItem
    Public Property WatchTime As DateTime
    Public Property Item As IPlayListItem
End Class

''' <summary>
''' The collection itself holds only entries added since the last merge, while older loaded or
''' downloaded entries sit in _archivedData; CombinedData and CombinedItemCount present both as one
''' history.
''' </summary>
Public Class WatchHistory
    Inherits UserSpecificDataCollection(Of WatchHistoryItem)
    ''' <summary>
    ''' Stays Nothing until OnDataLoaded runs and again after ClearItems; synchronization replaces
    ''' it with a materialized list.
    ''' </summary>
    Private _archivedData As IEnumerable(Of WatchHistoryItem)
    ''' <summary>
    ''' Entries already posted one by one from Add, so that a finished synchronization re-posts only
    ''' the others.
    ''' </summary>
    Private ReadOnly _sentItems As New List(Of WatchHistoryItem)

    Public ReadOnly Property CombinedData As IEnumerable(Of WatchHistoryItem)
        Get
            ' Archived entries come first and current ones after; Concat is lazy, so later
            ' additions to the collection show up without rebuilding.
            If _archivedData Is Nothing Then Return Me Else Return _archivedData.Concat(Me)
        End Get
    End Property

    Public ReadOnly Property CombinedItemCount As Integer
        Get
            Return Me.Count + If(_archivedData Is Nothing, 0, _archivedData.Count)
        End Get
    End Property

    ''' <summary>
    ''' Single shared instance; the constructor is private.
    ''' </summary>
    Private Shared ReadOnly _instance As WatchHistory = New WatchHistory
    Public Shared ReadOnly Property Instance As WatchHistory
        Get
            Return _instance
        End Get
    End Property

    ''' <summary>
    ''' Every entry is added to the collection, which raises CollectionChanged and so the
    ''' combined-property notifications, but only entries that are not local files are posted at
    ''' once, and only while logged on.
    ''' </summary>
    Public Sub Add(item As IPlayListItem)
        If item Is Nothing Then Throw New ArgumentNullException("item", "item is nothing.")
        Debug.WriteLine("WatchHistory.Add: {0}", item)
        Dim wh As New WatchHistoryItem With {.Item = item, .WatchTime = DateTime.Now}
        If SessionManager.Instance.IsLoggedOn AndAlso Not item.IsLocalFile Then
            ' This is recorded before the request is issued, so a later synchronization treats the
            ' entry as sent whatever the request's outcome.
            _sentItems.Add(wh)
            Me.SendHistoryAsync(New WatchHistoryItem() {wh})
        End If
        MyBase.Add(wh)
    End Sub

    ''' <summary>
    ''' One server batch; HistoryData is itself a JSON list of WatchHistoryItem.
    ''' </summary>
    Public Structure WatchHistoryBatch
        Public Property Id As Integer
        Public Property UserId As Integer
        Public Property HistoryData As String
    End Structure

    Public Structure AddWatchHistoryServerResponse
        Public Property BatchId As Integer
    End Structure


    ''' <summary>
    ''' Persisted under a user-specific storage key; a missing or unparsable value gives 0, because
    ''' TryParse leaves k at 0 when it fails.
    ''' </summary>
    Private Property SinceId As Integer
        Get
            Dim k As Integer = 0
            Integer.TryParse(Storage.GetValueNoThrow(GetStorageKey("LatestBatchId")), k)
            Return k

        End Get
        Set(ByVal value As Integer)
            Storage.SetValue(GetStorageKey("LatestBatchId"), value.ToString())
        End Set
    End Property

    Private Sub SendHistoryAsync(newItems As IEnumerable(Of WatchHistoryItem))
        ' Type names are written so that the concrete IPlayListItem type can be restored on
        ' download; a failure is logged and turned into an empty sequence, so SinceId stays
        ' unchanged.
        WebUtils.MakeRequestAsync(Urls.WatchHistoryAdd, JsonConvert.SerializeObject(newItems, Formatting.None, Utils.GetSerializationSettingsWithTypeName), True) _
            .Select(Function(s As String)
                        Return JsonConvert.DeserializeObject(Of AddWatchHistoryServerResponse)(s)
                    End Function) _
            .Catch(Function(ByVal ex As Exception)
                       Debug.WriteLine("Error while sending history to server: {0}", ex)
                       Return Observable.Empty(Of WatchHistory.AddWatchHistoryServerResponse)()
                   End Function) _
            .Subscribe(
            Sub(ByVal resp As WatchHistory.AddWatchHistoryServerResponse)
                ' A response that arrives after logoff is dropped.
                If SessionManager.Instance.IsLoggedOn Then
                    Me.SinceId = resp.BatchId
                End If
            End Sub)
    End Sub

    ''' <summary>
    ''' Fetches batches newer than SinceId and flattens each batch's HistoryData into items tagged
    ''' with their batch id. On completion it advances SinceId and, if the same user is still logged
    ''' on, posts unsent entries and moves everything into the archive.
    ''' </summary>
    Private Sub SynchronizeDataWithServerAsync()
        ' Captured so completion can detect that another user logged on meanwhile.
        Dim expectedUser As String = SessionManager.Instance.UserName
        ' Auto type handling restores concrete item types; the Error handler marks each failure
        ' handled, so one malformed entry is skipped instead of failing the whole response.
        Dim deserializationSettings As New JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.Auto}
        deserializationSettings.Error = Sub(s, e)
                                            Debug.WriteLine("Can't deserialize history data returned from server: {0}", e.ErrorContext.Error)
                                            e.ErrorContext.Handled = True
                                        End Sub
        Dim archivedDataLoadingCollection As New List(Of WatchHistoryItem)
        ' Starting at the stored value keeps SinceId from moving back; for example, with SinceId 5
        ' and batches 6 and 9, it ends at 9.
        Dim maxBatchId As Integer = Me.SinceId

        WebUtils.MakeRequestAsync(String.Format(Urls.WatchHistoryList, Me.SinceId), True) _
            .Select(Function(result As String)
                        Return New With {.result = result,
                                         .batches = JsonConvert.DeserializeObject(Of IEnumerable(Of WatchHistoryBatch))(result, deserializationSettings)}
                    End Function) _
            .SelectMany(Function(a)
                            ' Batches whose HistoryData yields no list are skipped, as are entries
                            ' or entries without an Item.
                            Return a.batches.ToObservable _
                                .Select(Function(b) New With {.result = a.result, .batches = a.batches, .b = b, .itemCollection = JsonConvert.DeserializeObject(Of IEnumerable(Of WatchHistoryItem))(b.HistoryData, deserializationSettings)}) _
                                .Where(Function(a2) a2.itemCollection IsNot Nothing) _
                                .SelectMany(Function(a2) a2.itemCollection.ToObservable.Select(Function(item) New With {.result = a2.result, .batches = a2.batches, .b = a2.b, .itemCollection = a2.itemCollection, .item = item})) _
                                .Where(Function(a2) a2.item IsNot Nothing AndAlso a2.item.Item IsNot Nothing) _
                                .Select(Function(a2) New With {.Item = a2.item, .BatchId = a2.b.Id})
                        End Function) _
            .Subscribe(Sub(item)
                           ' ok since we are using .Subscibe(Sub(), we are effectively calling it in the same synchronization context we were invoked from.
                           archivedDataLoadingCollection.Add(item.Item)
                           maxBatchId = Math.Max(maxBatchId, item.BatchId)
                       End Sub,
                       Sub(ex As Exception)
                           ' After an error, Rx does not run the completion handler, so nothing is
                           ' archived and SinceId stays unchanged.
                           Debug.WriteLine(ex.ToString)
                       End Sub,
                       Sub()
                           ' Batches whose entries were all filtered out therefore do not advance
                           ' SinceId.
                           If archivedDataLoadingCollection.Count = 0 Then Return

                           ' This is set before the user check, so it advances even when the merge
                           ' below is skipped.
                           Me.SinceId = maxBatchId
                           If SessionManager.Instance.IsLoggedOn AndAlso String.Equals(expectedUser, SessionManager.Instance.UserName) Then
                               Dim unsentItems As List(Of WatchHistoryItem) = Me.Where(Function(i) Not _sentItems.Contains(i)).ToList
                               If unsentItems.Count > 0 Then Me.SendHistoryAsync(unsentItems)

                               ' ok since we are using .Subscibe(Sub(), we are effectively calling it in the same synchronization context we were invoked from.
                               _archivedData = If(_archivedData, Enumerable.Empty(Of WatchHistoryItem)()).Concat(archivedDataLoadingCollection).Concat(Me).ToList
                               ' The archive was materialized with ToList above, so clearing now
                               ' keeps the current entries in it; ClearItemsInternal is used
                               ' because the ClearItems override would also discard the archive.
                               Me.ClearItemsInternal()
                               _sentItems.Clear()
                           End If
                       End Sub)
    End Sub

    ''' <summary>
    ''' Archive and current entries are saved together.
    ''' </summary>
    Protected Overrides Function GetDataToSave() As System.Collections.Generic.IEnumerable(Of WatchHistoryItem)
        Return Me.CombinedData
    End Function

    ''' <summary>
    ''' Loaded data replaces the archive, and a server synchronization follows every load.
    ''' </summary>
    Protected Overrides Sub OnDataLoaded(data As IEnumerable(Of WatchHistoryItem))
        _archivedData = data
        OnCombinedDataChanged()
        Me.SynchronizeDataWithServerAsync()
    End Sub

    ''' <summary>
    ''' A public Clear therefore empties both the archive and the current entries.
    ''' </summary>
    Protected Overrides Sub ClearItems()
        Debug.WriteLine("WatchHistory.ClearItems")
        _archivedData = Nothing
        MyBase.ClearItems()
    End Sub

    Private Sub New()
    End Sub

    Private Sub OnCombinedDataChanged()
        Me.OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs("CombinedData"))
        Me.OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs("CombinedItemCount"))
    End Sub

    Private Sub WatchHistoryDataProvider_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles MyBase.CollectionChanged
        OnCombinedDataChanged()
    End Sub

    ''' <summary>
    ''' Clears only the current entries by skipping the override above.
    ''' </summary>
    Protected Sub ClearItemsInternal()
        MyBase.ClearItems()
    End Sub
End Class

''' <summary>
''' Gives access to the shared WatchHistory through an object instance rather than the shared
''' property.
''' </summary>
Public Class WatchHistoryProvider
    Public ReadOnly Property Instance As WatchHistory
        Get
            Return WatchHistory.Instance
        End Get
    End Property
End Class
