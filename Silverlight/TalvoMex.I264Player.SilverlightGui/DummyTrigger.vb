''' <summary>
''' Trigger with no event source of its own: code calls Fire to run its actions, and IsAttached
''' tells whether it has an associated object.
''' </summary>
Friend Class DummyTrigger
	Inherits System.Windows.Interactivity.TriggerBase(Of System.Windows.DependencyObject)

	Public Sub Fire()
		Fire(Nothing)
	End Sub

	Public Sub Fire(ByVal parameter As Object)
		MyBase.InvokeActions(parameter)
	End Sub

	Public ReadOnly Property IsAttached As Boolean
		Get
			Return Me.AssociatedObject IsNot Nothing
		End Get
	End Property
End Class
