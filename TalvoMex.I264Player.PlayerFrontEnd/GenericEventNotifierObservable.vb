' Turns a .NET EventHandler event, reached through add and remove callbacks, into an
' IObservable(Of Object). Each Subscribe builds a token that attaches its own handler through the
' add callback. Each raise of the event becomes OnNext(Nothing), and the event arguments are
' dropped. Disposing the observable raises Disposed. Every live token then sends OnCompleted to
' its observer and detaches through the remove callback.
Imports System.Windows.Forms
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Interfaces

Class GenericEventObservable
    Implements IObservable(Of Object), IDisposable

    Public Sub New(subscribeHandler As Action(Of EventHandler), unsubscribeHandler As Action(Of EventHandler))
        If subscribeHandler Is Nothing Then
            Throw New ArgumentNullException("subscribeHandler", "subscribeHandler is nothing.")
        End If
        If unsubscribeHandler Is Nothing Then
            Throw New ArgumentNullException("unsubscribeHandler", "unsubscribeHandler is nothing.")
        End If
        _subscribeHandler = subscribeHandler
        _unsubscribeHandler = unsubscribeHandler
    End Sub

    Private _subscribeHandler As Action(Of EventHandler)
    Private _unsubscribeHandler As Action(Of EventHandler)

    ''' <summary>
    ''' Performs no disposal check. Each call attaches one more handler, and the returned token is
    ''' what detaches it.
    ''' </summary>
    Public Function Subscribe(observer As IObserver(Of Object)) As IDisposable Implements IObservable(Of Object).Subscribe
        Return New GenericEventObserverToken(Me, observer, _subscribeHandler, _unsubscribeHandler)
    End Function

#Region "IDisposable Support"
    Public Event Disposed As EventHandler

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                RaiseEvent Disposed(Me, EventArgs.Empty)
            End If
        End If
        ' The flag is set even on a finalizer-style call, so Disposed is raised at most once.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class

Class GenericEventObserverToken
    Implements IDisposable

    Private _subscribeHandler As Action(Of EventHandler)
    Private _unsubscribeHandler As Action(Of EventHandler)
    Public Sub New(parent As GenericEventObservable, observer As IObserver(Of Object), subscribeHandler As Action(Of EventHandler), unsubscribeHandler As Action(Of EventHandler))
        If (parent Is Nothing) Then
            Throw New ArgumentNullException("parent", "parent is nothing.")
        End If
        If subscribeHandler Is Nothing Then
            Throw New ArgumentNullException("subscribeHandler", "subscribeHandler is nothing.")
        End If
        If unsubscribeHandler Is Nothing Then
            Throw New ArgumentNullException("unsubscribeHandler", "unsubscribeHandler is nothing.")
        End If
        If observer Is Nothing Then
            Throw New ArgumentNullException("observer", "observer is nothing.")
        End If
        Me._parent = parent
        Me._subscribeHandler = subscribeHandler
        Me._unsubscribeHandler = unsubscribeHandler
        _observer = observer
        ' The handler is attached during construction, so the token is live as soon as Subscribe
        ' returns. Delegates made by AddressOf for the same method and instance compare equal,
        ' which is why the separate delegate built in Dispose removes this one.
        Me._subscribeHandler.Invoke(AddressOf Me.OnEvent)
    End Sub

    Private Sub OnEvent(sender As Object, e As EventArgs)
        Me._observer.OnNext(Nothing)
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Disposing the token directly only detaches the handler. OnCompleted is sent only from
        ' _parent_Disposed.
        If Not Me.disposedValue Then
            If disposing Then
                Me._unsubscribeHandler(AddressOf Me.OnEvent)
                ' Clearing the WithEvents field also unhooks the Disposed handler, so disposing
                ' the parent later does not reach this token.
                Me._parent = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Public ReadOnly Property Observer() As IObserver(Of Object)
        Get
            Return _observer
        End Get
    End Property
    Private WithEvents _parent As GenericEventObservable
    Private _observer As IObserver(Of Object)

    ''' <summary>
    ''' ObjectDisposedException from OnCompleted is swallowed so the token still detaches; any other
    ''' exception skips the Dispose below.
    ''' </summary>
    Private Sub _parent_Disposed(sender As Object, e As EventArgs) Handles _parent.Disposed
        Try
            Observer.OnCompleted()
        Catch ex As ObjectDisposedException
        End Try
        Me.Dispose()
    End Sub

End Class
