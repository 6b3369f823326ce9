Namespace Interfaces
    ''' <summary>
    ''' Represents playlist content.
    ''' </summary>
    ''' <remarks>Prefer to use PlayListItem.IsSavable to determine
    ''' whether or not an item is savable. And
    ''' <c>Contains(IPlayListItem)</c> to determine
    ''' whether or not a same item is already in
    ''' the playlist.</remarks>
    Public Interface IPlayList
        Inherits IList(Of IPlayListItem)

        ''' <summary>
        ''' Begin change the playlist. The instance lock 
        ''' is acquired during change.
        ''' </summary>
        ''' <remarks>Calls or returns from BeginEdit() and
        ''' EndEdit(...) must be balanced.</remarks>
        Sub BeginEdit()

        ''' <summary>
        ''' Finish a changes and release the lock.
        ''' </summary>
        ''' <param name="autoPlay">Indicated whether or
        ''' not to start playing item automatically.</param>
        Sub EndEdit(autoPlay As Boolean, preferredItemIndex As Integer)

        ''' <summary>
        ''' Removes all items that matches the specified condition.
        ''' </summary>
        ''' <param name="match">Describes condition.</param>
        ''' <returns>Count of items removed.</returns>
        Function RemoveAll(match As Predicate(Of IPlayListItem)) As Integer

        ''' <summary>
        ''' Gets value indicated the playlist is
        ''' starting receives a changes.
        ''' </summary>
        ReadOnly Property IsEditing() As Boolean


        ''' <summary>
        ''' BeginEdit takes the instance lock, so every BeginEdit needs a matching EndEdit. Put the
        ''' EndEdit in a Finally block so an exception during editing does not leave the lock held.
        ''' IsEditing reports whether an edit is open.
        ''' </summary>
        Event Updated As EventHandler(Of PlayListUpdatedEventArgs)

    End Interface

End Namespace
