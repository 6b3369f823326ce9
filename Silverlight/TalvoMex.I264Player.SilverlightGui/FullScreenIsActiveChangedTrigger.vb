' Trigger that runs its actions around full-screen switches of the shared FullScreenService.
' FiresOn is a flag set tested with And. Each bit picks one moment: before or after entering, and
' before or after leaving. IsActiveChanging is raised while IsActive still holds the old value.
' IsActiveChanged is raised after it flips, so the current value tells which direction the switch
' is going.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Interactivity
Imports System.Windows.Controls


Public Class FullScreenIsActiveChangedTrigger
	Inherits System.Windows.Interactivity.TriggerBase(Of DependencyObject)
	''' <summary>
	''' Defaults to AfterBoth, meaning the actions run on both entry and exit once the switch is
	''' done.
	''' </summary>
	Public Shared ReadOnly FiresOnProperty As DependencyProperty = DependencyProperty.Register("FiresOn", GetType(FullScreenIsActiveChangedTriggerFiresOn), GetType(FullScreenIsActiveChangedTrigger), New PropertyMetadata(FullScreenIsActiveChangedTriggerFiresOn.AfterBoth, AddressOf OnFiresOnChanged))

	Private Shared Sub OnFiresOnChanged(ByVal o As DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
		Dim that = CType(o, FullScreenIsActiveChangedTrigger)
		If that IsNot Nothing Then
			that.OnFiresOnChanged(CType(e.OldValue, FullScreenIsActiveChangedTriggerFiresOn), CType(e.NewValue, FullScreenIsActiveChangedTriggerFiresOn))
		End If
	End Sub

	Protected Overridable Sub OnFiresOnChanged(ByVal oldValue As FullScreenIsActiveChangedTriggerFiresOn, ByVal newValue As FullScreenIsActiveChangedTriggerFiresOn)
	End Sub

	Public Property FiresOn As FullScreenIsActiveChangedTriggerFiresOn
		Get
			Return CType(GetValue(FiresOnProperty), FullScreenIsActiveChangedTriggerFiresOn)
		End Get
		Set(ByVal value As FullScreenIsActiveChangedTriggerFiresOn)
			SetValue(FiresOnProperty, value)
		End Set
	End Property

	Protected Overrides Sub OnAttached()
		MyBase.OnAttached()
		' The service is a static singleton, so these handlers must be removed in OnDetaching or
		' the service keeps the trigger alive.
		AddHandler FullScreenService.Instance.IsActiveChanged, AddressOf OnFullScreenIsActiveChanged
		AddHandler FullScreenService.Instance.IsActiveChanging, AddressOf OnBeforeFullScreenIsActiveChanged
	End Sub

	Protected Overrides Sub OnDetaching()
		RemoveHandler FullScreenService.Instance.IsActiveChanged, AddressOf OnFullScreenIsActiveChanged
		RemoveHandler FullScreenService.Instance.IsActiveChanging, AddressOf OnBeforeFullScreenIsActiveChanged
		MyBase.OnDetaching()
	End Sub

	Private Sub OnFullScreenIsActiveChanged(ByVal sender As Object, ByVal e As EventArgs)
		If FullScreenService.Instance.IsActive Then
			' A flag fires only if all its bits are set in FiresOn, so a FiresOn holding Enter
			' fires here but not on exit.
			If (Me.FiresOn And FullScreenIsActiveChangedTriggerFiresOn.Enter) = FullScreenIsActiveChangedTriggerFiresOn.Enter Then
				MyBase.InvokeActions(Nothing)
			End If
		Else
			If (Me.FiresOn And FullScreenIsActiveChangedTriggerFiresOn.Exit) = FullScreenIsActiveChangedTriggerFiresOn.Exit Then
				MyBase.InvokeActions(Nothing)
			End If
		End If
	End Sub

	Private Sub OnBeforeFullScreenIsActiveChanged(ByVal sender As Object, ByVal e As EventArgs)
		' During IsActiveChanging the value has not flipped yet, so False means full screen is
		' about to be entered.
		If FullScreenService.Instance.IsActive = False Then
			If (Me.FiresOn And FullScreenIsActiveChangedTriggerFiresOn.BeforeEnter) = FullScreenIsActiveChangedTriggerFiresOn.BeforeEnter Then
				MyBase.InvokeActions(Nothing)
			End If
		Else
			If (Me.FiresOn And FullScreenIsActiveChangedTriggerFiresOn.BeforeExit) = FullScreenIsActiveChangedTriggerFiresOn.BeforeExit Then
				MyBase.InvokeActions(Nothing)
			End If
		End If
	End Sub
End Class
