Imports System.Collections.ObjectModel
Imports System.Threading
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Interfaces

''' <summary>
''' The controller's play list. An edit holds the list's lock from BeginEdit to EndEdit, and the
''' outermost EndEdit raises Updated.
''' </summary>
Public Class PlayList
    Inherits Collection(Of IPlayListItem)
    Implements IPlayList

    ''' <summary>
    ''' Counts nested BeginEdit calls by the thread that holds the lock on Me, so one thread may
    ''' open edits inside edits; it changes only while that lock is held.
    ''' </summary>
    Private _editDepth As Integer

    Public Event Updated As EventHandler(Of PlayListUpdatedEventArgs) Implements IPlayList.Updated

    Public Sub BeginEdit() Implements IPlayList.BeginEdit
        Monitor.Enter(Me)
        _editDepth += 1
    End Sub

    ''' <summary>
    ''' Must pair with a BeginEdit on the same thread, or Monitor.Exit throws. The depth is read
    ''' before the lock is released. Updated is raised after release, so handlers run without the
    ''' lock. Only the outermost call's autoPlay and preferredItemIndex reach the event.
    ''' </summary>
    Public Sub EndEdit(autoPlay As Boolean, preferredItemIndex As Integer) Implements IPlayList.EndEdit
        _editDepth -= 1
        Dim finished = _editDepth = 0
        Monitor.Exit(Me)

        If finished Then
            RaiseEvent Updated(Me, New PlayListUpdatedEventArgs(preferredItemIndex, autoPlay))
        End If
    End Sub

    Public ReadOnly Property IsEditing As Boolean Implements IPlayList.IsEditing
        Get
            Return _editDepth > 0
        End Get
    End Property

    Public Function RemoveAll(match As Predicate(Of IPlayListItem)) As Integer Implements IPlayList.RemoveAll
        Dim removed = 0
        ' Walks backwards so a removal never shifts an index still to be visited: with A, B, C
        ' where A and C match, i=2 removes C, i=1 keeps B, i=0 removes A, and 2 is returned.
        For i = Count - 1 To 0 Step -1
            If match(Me(i)) Then
                RemoveAt(i)
                removed += 1
            End If
        Next
        Return removed
    End Function
End Class
