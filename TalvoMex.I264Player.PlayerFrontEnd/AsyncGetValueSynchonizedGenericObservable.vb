' Runs a supplied getter on a thread-pool thread and sends its result, or the exception it throws,
' through the synchronized base class, which posts the delivery to the stored
' SynchronizationContext. When SendOnceOnly is set, the observable disposes itself after sending a
' value, and the posted disposal completes every subscriber.
Imports System.Threading

Class AsyncGetValueSynchonizedGenericObservable(Of T)
    Inherits SynchonizedGenericObservable(Of T)
    Private _valueGetter As Func(Of T)
    Public Sub New(getter As Func(Of T))
        ' Uses the calling thread's context; the base constructor throws ArgumentNullException
        ' when that thread has none.
        Me.New(SynchronizationContext.Current, getter)
    End Sub

    Public Sub New(syncContext As System.Threading.SynchronizationContext, getter As Func(Of T))
        MyBase.New(syncContext)
        If getter Is Nothing Then
            Throw New ArgumentNullException("getter", "getter is nothing.")
        End If
        _valueGetter = getter
    End Sub

    Public Property SendOnceOnly() As Boolean

    Public Sub SendValueAsync()
        ThreadPool.QueueUserWorkItem(
            Sub()
                Dim value As T
                Try
                    value = _valueGetter()
                Catch ex As Exception
                    SendError(ex)
                    ' A getter failure returns before the SendOnceOnly check, so subscribers get
                    ' OnError but this path never disposes the observable.
                    Return
                End Try
                SendNext(value)
                If Me.SendOnceOnly Then
                    Me.Dispose()
                End If
            End Sub,
            Nothing
        )
    End Sub
End Class
