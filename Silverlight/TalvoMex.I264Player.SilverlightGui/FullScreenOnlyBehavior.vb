' Behavior whose own Interaction triggers and behaviors, set on it rather than on the element,
' stay detached until full screen is active. While the service reports full screen, they are
' attached to this behavior's associated object. They are detached again when full screen ends or
' the behavior detaches.
Imports System.Windows
Imports System.Windows.Interactivity
Imports System.Windows.Controls

Public Class FullScreenOnlyBehavior
	Inherits Behavior(Of DependencyObject)
	Private _triggers As TriggerCollection, _behaviors As BehaviorCollection
	Public Sub New()
		' These collections belong to this behavior itself and are detached at once, so nothing
		' runs before the full-screen check.
		_triggers = System.Windows.Interactivity.Interaction.GetTriggers(Me)
		_behaviors = System.Windows.Interactivity.Interaction.GetBehaviors(Me)
		_triggers.Detach()
		_behaviors.Detach()
	End Sub

	Protected Overrides Sub OnAttached()
		MyBase.OnAttached()

		AddHandler FullScreenService.Instance.IsActiveChanged, AddressOf OnFullScreenIsActiveChanged
		If FullScreenService.Instance.IsActive Then
			_behaviors.Attach(Me.AssociatedObject)
			_triggers.Attach(Me.AssociatedObject)
		End If
	End Sub

	Protected Overrides Sub OnDetaching()
		' They are attached only while full screen is active, so they are detached only then.
		If FullScreenService.Instance.IsActive Then
			_behaviors.Detach()
			_triggers.Detach()
		End If
		RemoveHandler FullScreenService.Instance.IsActiveChanged, AddressOf OnFullScreenIsActiveChanged
		MyBase.OnDetaching()
	End Sub

	Private Sub OnFullScreenIsActiveChanged(ByVal sender As Object, ByVal e As EventArgs)
		If FullScreenService.Instance.IsActive Then
			_behaviors.Attach(Me.AssociatedObject)
			_triggers.Attach(Me.AssociatedObject)
		Else
			_behaviors.Detach()
			_triggers.Detach()
		End If
	End Sub

End Class
