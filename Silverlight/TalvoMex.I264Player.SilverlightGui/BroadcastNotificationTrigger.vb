' Fires its actions whenever BroadcastNotification.SendNotification sends a name equal to
' NotificationName, passing that name as the action parameter. It subscribes to the shared
' Notification event when attached and unsubscribes when detaching; between the two, the static
' event keeps the trigger reachable. NotificationName is read at each notification, so changing it
' takes effect without resubscribing.
Imports System.Windows
Imports System.Windows.Interactivity

''' <summary>
''' Provide an interactivity trigger that fires when a broadcast notification with the given name is sent.
''' </summary>
Public Class BroadcastNotificationTrigger
    Inherits TriggerBase(Of DependencyObject)
    Public Shared ReadOnly NotificationNameProperty As DependencyProperty = DependencyProperty.Register("NotificationName", GetType(String), GetType(BroadcastNotificationTrigger), New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnNotificationNameChanged))

    Public Sub New()
    End Sub

    Private Shared Sub OnNotificationNameChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim w As BroadcastNotificationTrigger = DirectCast(o, BroadcastNotificationTrigger)

        If w IsNot Nothing Then
            w.OnNotificationNameChanged(CStr(e.OldValue), CStr(e.NewValue))
        End If
    End Sub

    Protected Overridable Sub OnNotificationNameChanged(oldValue As String, newValue As String)
    End Sub

    Public Property NotificationName() As String
        Get
            Return CStr(GetValue(NotificationNameProperty))
        End Get
        Set(value As String)
            SetValue(NotificationNameProperty, value)
        End Set
    End Property

    Private Sub OnNotification(sender As Object, e As BroadcastNotificationEventArgs)
        ' Ordinal, case-sensitive comparison. A NotificationName of Nothing never matches, because
        ' SendNotification rejects empty names.
        If String.Equals(NotificationName, e.Name) Then
            InvokeActions(e.Name)
        End If
    End Sub

    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        AddHandler BroadcastNotification.Notification, AddressOf OnNotification
    End Sub

    Protected Overrides Sub OnDetaching()
        ' RemoveHandler with a new AddressOf delegate finds the one added in OnAttached, because
        ' delegates with the same target and method compare equal.
        RemoveHandler BroadcastNotification.Notification, AddressOf OnNotification
        MyBase.OnDetaching()
    End Sub
End Class
