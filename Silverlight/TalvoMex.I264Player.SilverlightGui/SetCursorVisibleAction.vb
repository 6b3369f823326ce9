' Shows or hides the mouse cursor through the host application window service each time the
' trigger fires, using the Visible value current at that moment.
Imports System.Windows
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host

Public Class SetCursorVisibleAction
   Inherits HostServiceAction(Of IApplicationWindow)

   ''' <summary>
   ''' No default value is passed, so Visible starts as the Boolean default, False, and an action
   ''' left unconfigured hides the cursor.
   ''' </summary>
   Public Shared ReadOnly VisibleProperty As DependencyProperty = DependencyProperty.Register("Visible", GetType(Boolean), GetType(SetCursorVisibleAction), New PropertyMetadata(AddressOf OnVisibleChanged))
   Private Shared Sub OnVisibleChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
      Dim that = DirectCast(o, SetCursorVisibleAction)
      If that Is Nothing Then Return
      that.OnVisibleChanged(CType(e.OldValue, Boolean), CType(e.NewValue, Boolean))
   End Sub
   Protected Overridable Sub OnVisibleChanged(ByVal oldValue As Boolean, ByVal newValue As Boolean)
   End Sub
   Public Property Visible() As Boolean
      Get
         Return GetValue(VisibleProperty)
      End Get
      Set(ByVal value As Boolean)
         SetValue(VisibleProperty, value)
      End Set
   End Property

   Protected Overrides Sub Invoke(parameter As Object)
      Service.SetCursorVisible(Visible)
   End Sub

End Class
