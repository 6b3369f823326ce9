' Scrolls the target ScrollViewer back to its top whenever the trigger fires.
Imports System.Windows.Controls
Imports System.Windows.Interactivity

Public Class ScrollToTopAction
   Inherits TargetedTriggerAction(Of ScrollViewer)

   Protected Overrides Sub Invoke(parameter As Object)
      Me.Target.ScrollToTop()
   End Sub

End Class
