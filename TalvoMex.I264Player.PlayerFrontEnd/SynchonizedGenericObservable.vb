' Posts SendNext, SendError and Dispose to a SynchronizationContext instead of running them on the
' caller's thread, so subscribers are called wherever that context runs work. Because posting is
' asynchronous, a Send issued after Dispose but before the posted disposal runs still passes the
' disposed check.
Imports System.Threading
Imports TalvoMex.I264Player.Common
Class SynchonizedGenericObservable(Of T)
    Inherits GenericObservable(Of T)

    Private _syncContext As SynchronizationContext

    Public Sub New(syncContext As SynchronizationContext)
        If syncContext Is Nothing Then
            Throw New ArgumentNullException("syncContext", "syncContext is nothing.")
        End If
        _syncContext = syncContext
    End Sub

    Public Sub New()
        ' Throws ArgumentNullException when the calling thread has no current context.
        Me.New(SynchronizationContext.Current)
    End Sub

    Public ReadOnly Property SyncContext() As SynchronizationContext
        Get
            Return _syncContext
        End Get
    End Property

    Public Overrides Sub SendError(ex As Exception)
        CheckDisposed()
        Me.SyncContext.Post(Sub() MyBase.SendError(ex), Nothing)
    End Sub

    Public Overrides Sub SendNext(obj As T)
        CheckDisposed()
        Me.SyncContext.Post(Sub() MyBase.SendNext(obj), Nothing)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The check runs before the posted base Dispose sets the flag. A Dispose called after that
        ' posted call has run therefore throws ObjectDisposedException, instead of being ignored
        ' as in the base class.
        CheckDisposed()
        Me.SyncContext.Post(Sub() MyBase.Dispose(disposing), Nothing)
    End Sub
End Class
