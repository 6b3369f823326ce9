' A subject-style observable built on .NET events. SendNext, SendError and Dispose raise events
' that each subscription token handles by forwarding to its own observer, synchronously on the
' calling thread. Dispose raises Disposing once, so every token sends OnCompleted and unhooks
' itself. After that, Send and Subscribe throw ObjectDisposedException.
Imports System.Windows.Forms
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Interfaces

Class GenericObservable(Of T)
    Implements IObservable(Of T), IDisposable

    Public Event NextEvent As EventHandler(Of GenericObservableNextEventArgs(Of T))
    Public Event ErrorEvent As EventHandler(Of ErrorEventArgs)
    Public Event Disposing As EventHandler

    Protected Sub CheckDisposed()
        If Me.disposedValue Then
            Throw New ObjectDisposedException(Me.GetType().Name)
        End If
    End Sub

    ''' <summary>
    ''' Overridable so SynchonizedGenericObservable can post delivery to a context instead of
    ''' raising events on the caller's thread.
    ''' </summary>
    Public Overridable Sub SendNext(obj As T)
        CheckDisposed()
        RaiseEvent NextEvent(Me, New GenericObservableNextEventArgs(Of T)(obj))
    End Sub

    Public Overridable Sub SendError(ex As Exception)
        CheckDisposed()
        RaiseEvent ErrorEvent(Me, New ErrorEventArgs(ex))
    End Sub

    Public Function Subscribe(observer As IObserver(Of T)) As IDisposable Implements IObservable(Of T).Subscribe
        CheckDisposed()
        ' The token hooks this object's events through its WithEvents field, which keeps it
        ' subscribed until it or this object is disposed.
        Return New GenericObservableToken(Of T)(Me, observer)
    End Function

#Region "IDisposable Support"

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            ' The flag is set before Disposing is raised, so a handler that calls Dispose again
            ' re-entrantly does nothing.
            Me.disposedValue = True
            If disposing Then
                RaiseEvent Disposing(Me, EventArgs.Empty)
            End If
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class

Class GenericObservableNextEventArgs(Of T)
    Inherits EventArgs
    Public Sub New(data As T)
        _data = data
    End Sub

    Private _data As T
    Public ReadOnly Property Data() As T
        Get
            Return _data
        End Get
    End Property
End Class

''' <summary>
''' Connects one observer to a GenericObservable. It forwards NextEvent to OnNext and ErrorEvent to
''' OnError, and completes the observer when either side is disposed.
''' </summary>
Class GenericObservableToken(Of T)
    Implements IDisposable

    Public Sub New(parent As GenericObservable(Of T), observer As IObserver(Of T))
        If parent Is Nothing Then
            Throw New ArgumentNullException("parent", "parent is nothing.")
        End If
        If observer Is Nothing Then
            Throw New ArgumentNullException("observer", "observer is nothing.")
        End If
        Me._parent = parent
        _observer = observer
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Runs at most once. Whether the subscriber disposes the token or the parent is disposed,
        ' the observer gets one OnCompleted and the WithEvents link is cleared, which unhooks all
        ' three parent events.
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    _observer.OnCompleted()
                Catch ex As ObjectDisposedException
                End Try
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
    Private WithEvents _parent As GenericObservable(Of T)

    Private Sub _parent_Disposing(sender As Object, e As EventArgs) Handles _parent.Disposing
        Me.Dispose()
    End Sub

    Private Sub _parent_ErrorEvent(sender As Object, e As ErrorEventArgs) Handles _parent.ErrorEvent
        ' An error does not end the subscription; the token stays attached and can still receive
        ' later values.
        _observer.OnError(e.Exception)
    End Sub

    Public ReadOnly Property Parent() As GenericObservable(Of T)
        Get
            Return _parent
        End Get
    End Property
    Public ReadOnly Property Observer() As IObserver(Of T)
        Get
            Return _observer
        End Get
    End Property
    Private _observer As IObserver(Of T)

    Private Sub _parent_NextEvent(sender As Object, e As GenericObservableNextEventArgs(Of T)) Handles _parent.NextEvent
        _observer.OnNext(e.Data)
    End Sub
End Class
