' Declares an observer pair in System: Subscribe registers an observer and returns an IDisposable
' for the subscription.
Imports TalvoMex.I264Player.Common
Namespace Global.System

    Public Interface IObservable(Of T)
        Function Subscribe(observer As IObserver(Of T)) As IDisposable
    End Interface

    Public Interface IObserver(Of T)
        Sub OnCompleted()

        Sub OnError(exception As Exception)

        Sub OnNext(value As T)
    End Interface

End Namespace
