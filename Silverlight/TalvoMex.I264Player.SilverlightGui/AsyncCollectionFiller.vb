' Copies the items of an enumerable into an ICollection in batches, running each batch as a
' separate callback posted to a SynchronizationContext so the owning thread stays free between
' batches. Start takes the enumerator and posts the first batch. DoAddBatch adds up to BatchSize
' items and posts itself again until the source runs out, then disposes the enumerator and raises
' FillComplete. Stop clears the enumerator on the context, so later batch callbacks do nothing.
' _source doubles as the busy flag: Nothing means idle.
Imports System.Collections
Imports System.Collections.Generic
Imports System.Threading

Public Class AsyncCollectionFiller(Of T)
    Private _collection As ICollection(Of T)
    Private _syncContext As SynchronizationContext
    Private _batchSize As Integer = 1

    Private _source As IEnumerator(Of T)

    ' Occurs in the SyncContext.
    Public Event FillComplete As EventHandler

    Private Sub AddNextBatchAsync()
        _syncContext.Post(AddressOf DoAddBatch, Nothing)
    End Sub

    Private Sub DoAddBatch(ByVal state As Object)
        ' A batch posted before Stop still runs, and this check makes it return without adding
        ' anything.
        If _source Is Nothing Then Return

        ' With BatchSize 3 and 7 items the callbacks add 3, then 3, then 1, and the third one hits
        ' the end and raises FillComplete. With 6 items a fourth callback adds nothing and raises
        ' it.
        For i = 1 To BatchSize
            If Not _source.MoveNext Then
                _source.Dispose()
                _source = Nothing

                RaiseEvent FillComplete(Me, EventArgs.Empty)
                Return
            Else
                _collection.Add(_source.Current)
            End If
        Next

        ' Posting again instead of looping gives the context a chance to run other work between
        ' batches.
        AddNextBatchAsync()
    End Sub

    Public Sub New(ByVal collection As ICollection(Of T), ByVal syncContext As SynchronizationContext)
        If collection Is Nothing Then
            Throw New ArgumentNullException("collection", "collection is nothing.")
        End If

        If collection.IsReadOnly Then
            Throw New ArgumentException("collection must not be read-only.", "collection")
        End If

        If syncContext Is Nothing Then
            Throw New ArgumentNullException("syncContext", "syncContext is nothing.")
        End If

        _collection = collection
        _syncContext = syncContext
    End Sub

    Public Sub Start(ByVal source As IEnumerable(Of T))
        If source Is Nothing Then
            Throw New ArgumentNullException("source", "source is nothing.")
        End If

        ' Only one fill at a time. After FillComplete or Stop, _source is Nothing again, so Start
        ' can be called once more.
        If _source IsNot Nothing Then
            Throw New InvalidOperationException("This instance is already filling the collection.")
        End If

        _source = source.GetEnumerator()

        AddNextBatchAsync()
    End Sub

    Private Sub DoStop(ByVal state As Object)
        If _source IsNot Nothing Then
            _source.Dispose()
            _source = Nothing
        End If
    End Sub

    Public Sub [Stop]()
        ' Send blocks until DoStop has run on the context. FillComplete is not raised when a fill
        ' is stopped.
        _syncContext.Send(AddressOf DoStop, Nothing)
    End Sub

    Public Property BatchSize As Integer
        Get
            Return _batchSize
        End Get
        Set(ByVal value As Integer)
            ' A new size takes effect from the next batch callback, even during a fill.
            If value < 1 Then
                Throw New ArgumentException("value must be greater or equal to 1.")
            End If

            _batchSize = value
        End Set
    End Property

    Public ReadOnly Property Collection As ICollection(Of T)
        Get
            Return _collection
        End Get
    End Property

    Public ReadOnly Property SyncContext As SynchronizationContext
        Get
            Return _syncContext
        End Get
    End Property
End Class
