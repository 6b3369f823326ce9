' Wraps a player download task for the host. Every member checks disposal and then forwards to the
' inner task. The inner task's completion event is re-raised as this object's DownloadCompleted,
' which GetDownloadCompleted also exposes as an observable. SaveAsAsync runs the save on a pool
' thread and reports the result on the caller's context. Dispose detaches from the inner task,
' completes the completion observable's subscribers, and disposes the inner task in the
' background.
Imports System.Threading
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Interfaces
Imports TalvoMex.I264Player.Silverlight.Hosting
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host

Class DownloadTaskInterop
    Inherits DispatchObjectImplementerBase
    Implements IDownloadTaskInterop

    Public Sub New(inner As Common.Interfaces.IDownloadTask)
        If (inner Is Nothing) Then
            Throw New ArgumentNullException("inner", "inner is nothing.")
        End If
        _inner = inner
    End Sub

    Private _downloadCompleted As EventHandler

    ''' <summary>
    ''' A handler added once the movie is whole (a local file is whole from the start, and its
    ''' receiver raises no completion) is called at once, so a late subscriber sees the completion.
    ''' </summary>
    Public Custom Event DownloadCompleted As EventHandler Implements IDownloadTaskInterop.DownloadCompleted
        AddHandler(value As EventHandler)
            _downloadCompleted = CType([Delegate].Combine(_downloadCompleted, value), EventHandler)
            ' After Dispose, _inner is Nothing, so a handler added then is stored but never
            ' replayed.
            If _inner IsNot Nothing AndAlso _inner.Progress >= 1 Then value(Me, EventArgs.Empty)
        End AddHandler
        RemoveHandler(value As EventHandler)
            _downloadCompleted = CType([Delegate].Remove(_downloadCompleted, value), EventHandler)
        End RemoveHandler
        RaiseEvent(sender As Object, e As EventArgs)
            If _downloadCompleted IsNot Nothing Then _downloadCompleted(sender, e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Throws ObjectDisposedException after Dispose instead of returning Nothing.
    ''' </summary>
    Public ReadOnly Property Inner() As IDownloadTask
        Get
            Me.CheckDisposed()
            Return _inner
        End Get
    End Property
    Public ReadOnly Property Progress() As Double Implements Silverlight.InteropContracts.Host.IDownloadTaskInterop.Progress
        Get
            Me.CheckDisposed()
            Return _inner.Progress
        End Get
    End Property
    Public Sub SaveAs(targetFileName As String) Implements IDownloadTaskInterop.SaveAs
        Me.CheckDisposed()
        _inner.SaveAs(targetFileName)
    End Sub
    Public ReadOnly Property Size() As Long Implements IDownloadTaskInterop.Size
        Get
            Me.CheckDisposed()
            Try
                ' The bare Throw rethrows the original exception with its stack trace intact; in
                ' debug builds the debugger breaks first.
                Return _inner.Size
            Catch ex As Exception
#If DEBUG Then
                Stop
#End If
                Throw
            End Try
        End Get
    End Property
    Public ReadOnly Property Speed() As Integer Implements IDownloadTaskInterop.Speed
        Get
            Me.CheckDisposed()
            Return _inner.Speed
        End Get
    End Property
    Public ReadOnly Property Url() As String Implements IDownloadTaskInterop.Url
        Get
            Me.CheckDisposed()
            Return _inner.Url
        End Get
    End Property

    ''' <summary>
    ''' Returns the same shared observable on each call. Once the object is disposed this returns
    ''' Nothing.
    ''' </summary>
    Public Function GetDownloadCompleted() As System.IObservable(Of Object) Implements IDownloadTaskInterop.GetDownloadCompleted
        Return _observable
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If (disposing AndAlso Not MyBase.IsDisposed) Then
            ' The local copy is needed because _inner is cleared before the background disposal
            ' runs. Setting the WithEvents field to Nothing also unhooks the inner task's
            ' DownloadCompleted handler.
            Dim oldInner As IDownloadTask = _inner
            _inner = Nothing
            ' Disposing the observable raises its Disposed event, so each subscriber gets
            ' OnCompleted and its handler is removed from DownloadCompleted.
            _observable.Dispose()
            _observable = Nothing
            ' The inner task is disposed on a pool thread, so Dispose returns without waiting for
            ' that work.
            ThreadPool.QueueUserWorkItem(Sub() oldInner.Dispose())
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private WithEvents _inner As IDownloadTask
    Private Sub _inner_DownloadCompleted(sender As Object, e As EventArgs) Handles _inner.DownloadCompleted
        RaiseEvent DownloadCompleted(Me, e)
    End Sub

    Public Function SaveAsAsync(fileName As String) As System.IObservable(Of Object) Implements IDownloadTaskInterop.SaveAsAsync
        Dim observable = New GenericNotifierObservable()
        ' The context is captured on the calling thread because the lambda below runs on a pool
        ' thread. The caller must therefore have a context to post the outcome back to.
        Dim current As SynchronizationContext = SynchronizationContext.Current
        ThreadPool.QueueUserWorkItem(
            Sub(o)
                Dim ex As Exception = Nothing
                Try
                    Me.SaveAs(fileName)
                Catch ex2 As Exception
                    Me.Log.WarnFormat("Error while saving {0}: {1}", fileName, ex2)
                    ex = ex2
                End Try
                ' The outcome is posted rather than sent at once, so a subscriber that subscribes
                ' right after SaveAsAsync returns, on that same context, is in place before the
                ' notification or error arrives.
                current.Post(
                    Sub(p)
                        If (ex Is Nothing) Then
                            observable.SendNotification()
                        Else
                            observable.SendError(ex)
                        End If
                        ' The observable delivers exactly one outcome and is then disposed, which
                        ' sends OnCompleted. A Subscribe made after that throws
                        ' ObjectDisposedException.
                        observable.Dispose()
                    End Sub,
                    Nothing
                )
            End Sub
        )
        Return observable
    End Function

    Public Property DisplayName As String Implements IDownloadTaskInterop.DisplayName
        Get
            Me.CheckDisposed()
            ' Goes through Inner, which checks disposal a second time, rather than through the
            ' field.
            Return Inner.DisplayName
        End Get
        Set(value As String)
            Me.CheckDisposed()
            Inner.DisplayName = value
        End Set
    End Property

    ''' <summary>
    ''' Each subscription adds its own handler to the custom DownloadCompleted event. As a result,
    ''' subscribing to an already complete download (Progress &gt;= 1) yields OnNext at once,
    ''' through the replay in AddHandler.
    ''' </summary>
    Private _observable As New GenericEventObservable(
        Sub(h As EventHandler)
            AddHandler DownloadCompleted, h
        End Sub,
        Sub(h As EventHandler)
            RemoveHandler DownloadCompleted, h
        End Sub)
End Class
