' Base for targeted actions that need a host service. The service is looked up on first read of
' Service and cached in the field.
Imports System.Windows

Public MustInherit Class HostServiceAction(Of TServiceInterface As Class, TTarget As DependencyObject)
	Inherits System.Windows.Interactivity.TargetedTriggerAction(Of TTarget)


	Private _service As TServiceInterface
	Public ReadOnly Property Service As TServiceInterface
		Get
			' Cached after the first successful lookup; a Nothing result is looked up again on the
			' next read.
			If _service Is Nothing Then
				_service = Interop.ServiceManager.GetService(Of TServiceInterface)()
			End If
			Return _service
		End Get
	End Property
End Class
