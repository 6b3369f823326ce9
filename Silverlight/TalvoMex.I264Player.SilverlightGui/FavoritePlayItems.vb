' Keeps the user's favorite movies in a single shared collection and mirrors each insert and
' removal to the server. An inserted item with Id below zero is posted, and the server's reply
' assigns its Id. Removing an item that has an Id sends a delete request. A removal that happens
' before the reply arrives is held back and completed once the Id comes in.
Imports TalvoMex.I264Player.SilverlightGui.Profile

Partial Public Class FavoritePlayItems
    Inherits UserSpecificDataCollection(Of FavoritePlayItem)

    ''' <summary>
    ''' The only instance; the private constructor keeps others from being created.
    ''' </summary>
    Private Shared ReadOnly _instance As New FavoritePlayItems
    ' Items the user removed while their add request was still waiting for an Id.
    Private ReadOnly _removedBeforeSent As New List(Of FavoritePlayItem)

    Public Overloads Sub Add(item As Data.MovieItem)
        If item Is Nothing Then
            Throw New ArgumentNullException("item", "item is nothing.")
        End If

        ' Goes through InsertItem, which drops duplicates and posts the new item because its Id is
        ' still -1.
        Add(New FavoritePlayItem With {
            .Timestamp = DateTimeOffset.Now,
            .Value = item
        })
    End Sub

    Private Sub SendItemToServerAsync(item As FavoritePlayItem)
        If item Is Nothing Then Throw New ArgumentNullException("item", "item is nothing.")

        ' Only Timestamp and Value are posted, with type names in the JSON; the reply carries the
        ' new Id.
        WebUtils.WebUtils.MakeRequestAsync(My.Resources.Urls.FavoriteAdd,
                                           Newtonsoft.Json.JsonConvert.SerializeObject(
                                                New With {
                                                   .Timestamp = item.Timestamp,
                                                   .Value = item.Value
                                               }, Newtonsoft.Json.Formatting.None,
                                               Utils.GetSerializationSettingsWithTypeName), True) _
            .Select(Of AddFavoriteServerResponse)(Function(s) Newtonsoft.Json.JsonConvert.DeserializeObject(Of AddFavoriteServerResponse)(s)) _
            .Subscribe(Sub(resp)
                           ' The Id stays -1 until this response arrives, so an item removed
                           ' before then is deleted on the server here.
                           item.Id = resp.Id
                           ' For example, an item is added with Id -1 and removed while the post
                           ' is pending, and the reply has Id 42: Id becomes 42, a delete for 42
                           ' is sent, and Id returns to -1.
                           If _removedBeforeSent.Remove(item) Then
                               RemoveItemFromServerAsync(item)
                               item.Id = -1
                           End If
                       End Sub,
                       Sub(ex)
                           ' On failure the item keeps Id -1 and is no longer tracked as removed.
                           _removedBeforeSent.Remove(item)
                           Debug.WriteLine("Unable to add favorite in server: {0}", ex)
                       End Sub)
    End Sub

    Private Sub RemoveItemFromServerAsync(itemToBeRemoved As FavoritePlayItem)
        If itemToBeRemoved Is Nothing Then Throw New ArgumentNullException("itemToBeRemoved", "itemToBeRemoved is nothing.")

        ' The item's Id is formatted into the FavoriteRemove URL template; replies and errors are
        ' only logged.
        WebUtils.WebUtils.MakeRequestAsync(String.Format(My.Resources.Urls.FavoriteRemove, itemToBeRemoved.Id), True) _
                                            .Subscribe(Sub(resp)
                                                           Debug.WriteLine(resp)
                                                       End Sub,
                                                       Sub(ex)
                                                           Debug.WriteLine(ex)
                                                       End Sub)
    End Sub

    Protected Overrides Sub OnDataLoaded(data As System.Collections.Generic.IEnumerable(Of FavoritePlayItem))
        MyBase.OnDataLoaded(data)
        ' Runs after the base class has handled the loaded data.
        SynchronizeWithServerAsync()
    End Sub

    Protected Overrides Sub InsertItem(index As Integer, item As FavoritePlayItem)
        If item Is Nothing Then
            Throw New ArgumentNullException("item", "item is nothing.")
        End If

        ' Duplicates are matched on Value equality, not on the wrapper, so adding the same movie
        ' twice keeps the first entry and sends nothing.
        If Me.Any(Function(i) i.Value.Equals(item.Value)) Then Return

        MyBase.InsertItem(index, item)

        ' Items that already carry an Id of zero or more are inserted without a request.
        If item.Id < 0 Then
            SendItemToServerAsync(item)
        End If
    End Sub

    Protected Overrides Sub RemoveItem(index As Integer)
        Dim item As FavoritePlayItem = Me(index)
        MyBase.RemoveItem(index)

        ' Only items with a server Id are deleted remotely; one still waiting for its Id is deleted
        ' when the Id arrives. Resetting the Id to -1 means that adding the same object again
        ' posts it anew.
        If item.Id >= 0 Then
            RemoveItemFromServerAsync(item)
            item.Id = -1
        Else
            _removedBeforeSent.Add(item)
        End If
    End Sub

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Instance As FavoritePlayItems
        Get
            Return _instance
        End Get
    End Property

    ''' <summary>
    ''' Shape of the add reply; only Id is read.
    ''' </summary>
    Public Structure AddFavoriteServerResponse
        Property Id As Integer
    End Structure

End Class
