Imports System.Windows
Imports System.Windows.Interactivity

''' <summary>
''' Broadcasts the notification named by NotificationName.
''' </summary>
Public Class SendBroadcastNotificationAction
   Inherits TriggerAction(Of DependencyObject)

   ''' <summary>
   ''' Registers NotificationName with UnsetValue as its default, so the property starts with no
   ''' name, and sends each change through the shared callback below.
   ''' </summary>
   Public Shared ReadOnly NotificationNameProperty As DependencyProperty = DependencyProperty.Register("NotificationName", GetType(String), GetType(SendBroadcastNotificationAction), New PropertyMetadata(System.Windows.DependencyProperty.UnsetValue, New System.Windows.PropertyChangedCallback(AddressOf OnNotificationNameChanged)))
   ''' <summary>
   ''' The shared callback gets the owning object, casts it back to this action and passes the old
   ''' and new names to the overridable instance method.
   ''' </summary>
   Private Shared Sub OnNotificationNameChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
      Dim that = DirectCast(o, SendBroadcastNotificationAction)
      If that Is Nothing Then Return
      that.OnNotificationNameChanged(CType(e.OldValue, String), CType(e.NewValue, String))
   End Sub
   ''' <summary>
   ''' Does nothing here; a subclass overrides it to react when the name changes.
   ''' </summary>
   Protected Overridable Sub OnNotificationNameChanged(ByVal oldValue As String, ByVal newValue As String)
   End Sub
   Public Property NotificationName() As String
      Get
         Return GetValue(NotificationNameProperty)
      End Get
      Set(ByVal value As String)
         SetValue(NotificationNameProperty, value)
      End Set
   End Property

   ''' <summary>
   ''' The trigger's parameter is ignored, so only the name is sent.
   ''' </summary>
   Protected Overrides Sub Invoke(parameter As Object)
      ' The name is read when the trigger fires, so a bound value is current at send time.
      BroadcastNotification.SendNotification(NotificationName)
   End Sub

End Class
