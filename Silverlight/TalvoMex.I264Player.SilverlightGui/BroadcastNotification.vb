''' <summary>
''' Provide notification publish/subscribe services.
''' </summary>
Public NotInheritable Class BroadcastNotification
    ''' <summary>
    ''' Shared event that SendNotification raises with a Nothing sender. Every subscriber made
    ''' through the observable below or through BroadcastNotificationTrigger hangs on this one
    ''' event, so each handler stays referenced until it is removed.
    ''' </summary>
    Public Shared Event Notification As EventHandler(Of BroadcastNotificationEventArgs)

    ''' <summary>
    ''' Each Subscribe on this sequence adds its own handler to Notification, and disposing that
    ''' subscription removes it. The sequence yields only the notification name, so subscribers
    ''' never see the sender or the event args.
    ''' </summary>
    Public Shared ReadOnly _notificationObservable As IObservable(Of String) = From e In Observable.FromEvent(Of BroadcastNotificationEventArgs)(
            Sub(h As EventHandler(Of BroadcastNotificationEventArgs))
                AddHandler Notification, h
            End Sub,
            Sub(h As EventHandler(Of BroadcastNotificationEventArgs))
                RemoveHandler Notification, h
            End Sub) Select e.EventArgs.Name

    Public Shared ReadOnly Property NotificationObservable() As IObservable(Of String)
        Get
            Return _notificationObservable
        End Get
    End Property

    ''' <summary>
    ''' Subscribes handler to names equal to notificationName. The returned IDisposable is the only
    ''' way to unsubscribe, and while it is live the shared event keeps handler and anything it
    ''' captures reachable.
    ''' </summary>
    Public Shared Function Register(notificationName As String, handler As Action(Of String)) As IDisposable
        If String.IsNullOrEmpty(notificationName) Then
            Throw New ArgumentException("notificationName is nothing or empty.", "notificationName")
        End If

        If handler Is Nothing Then
            Throw New ArgumentNullException("handler", "handler is nothing.")
        End If

        ' String.Equals here is ordinal and case-sensitive, so a notification sent as
        ' "ShowLatestMovies" does not reach a registration for "showlatestmovies".
        Return (From s In NotificationObservable Where String.Equals(s, notificationName)).Subscribe(handler)
    End Function

    Public Shared Function RegisterWeak(Of TInstance As Class)(notificationName As String, instance As TInstance, handler As Action(Of TInstance, String)) As IDisposable
        If String.IsNullOrEmpty(notificationName) Then
            Throw New ArgumentException("notificationName is nothing or empty.", "notificationName")
        End If

        If handler Is Nothing Then
            Throw New ArgumentNullException("handler", "handler is nothing.")
        End If

        If instance Is Nothing Then
            Throw New ArgumentNullException("instance", "instance is nothing.")
        End If

        ' A static handler has no delegate target, so the subscription holds the instance only
        ' through the weak reference below, and the instance can be collected while still
        ' subscribed.
        If Not handler.Method.IsStatic Then
            Throw New ArgumentException("handler must be static, otherwise it may still cause memory leak.", "handler")
        End If

        Debug.WriteLine("RegisterWeak: {0}, {1}", GetType(TInstance).Name, notificationName)

        Dim weakTarget As WeakReference = New WeakReference(instance)

        Dim subscriber As IDisposable = Nothing

        ' The lambda captures weakTarget, handler and subscriber but not instance. Subscriber is
        ' read when a notification arrives, after Register has returned and the variable has been
        ' assigned.
        subscriber = Register(notificationName, Sub(n)
                                                    Dim target = CType(weakTarget.Target, TInstance)

                                                    If target Is Nothing Then
                                                        'The target has already gone.
                                                        Debug.WriteLine("RegisterWeak: Target GCed, {0}, {1}", GetType(TInstance).Name, notificationName)
                                                        ' Removes the handler from the shared event once the
                                                        ' target has been collected, so a dead subscription
                                                        ' is cleaned up on the first notification after
                                                        ' collection.
                                                        subscriber.Dispose()
                                                    Else
                                                        handler(target, n)
                                                    End If
                                                End Sub)

        Return subscriber
    End Function

    Public Shared Sub SendNotification(name As String)
        If String.IsNullOrEmpty(name) Then
            Throw New ArgumentException("name is nothing or empty.", "name")
        End If

        ' Handlers run synchronously on the caller's thread before SendNotification returns.
        RaiseEvent Notification(Nothing, New BroadcastNotificationEventArgs(name))
    End Sub

    Private Sub New()
    End Sub
End Class

''' <summary>
''' Provide event args for BroadcastNotification.
''' </summary>
Public Class BroadcastNotificationEventArgs
    Inherits EventArgs
    Private _name As String

    Public Sub New(name As String)
        _name = name
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property
End Class

''' <summary>
''' Provide well-known notification names.
''' </summary>
Public NotInheritable Class BroadcastNotificationNames
    Public Shared ReadOnly NOTIFICATION_SHOW_LATEST_MOVIES As String

    Shared Sub New()
        ' Names are compared ordinally, so Register calls and trigger NotificationName values must
        ' use this exact spelling and case.
        NOTIFICATION_SHOW_LATEST_MOVIES = "ShowLatestMovies"
    End Sub

    Private Sub New()
    End Sub
End Class
