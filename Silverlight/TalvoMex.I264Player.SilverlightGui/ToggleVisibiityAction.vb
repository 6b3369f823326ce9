' Trigger action that flips its target between Visible and Collapsed each time it fires.
Imports System
Imports System.Windows
Imports System.Windows.Interactivity

Public Class ToggleVisibiityAction : Inherits TargetedTriggerAction(Of UIElement)

    Protected Overrides Sub Invoke(ByVal o As Object)
        Target.Visibility = If(Target.Visibility = Visibility.Visible, Visibility.Collapsed, Visibility.Visible)
    End Sub
End Class
