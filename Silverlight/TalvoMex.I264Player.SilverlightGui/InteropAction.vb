' Untargeted action exposing a host service; the service is looked up again on every read, not
' cached.
Imports System.Windows
Imports System.Windows.Interactivity

Public MustInherit Class InteropAction(Of TInterface As Class)
	Inherits TriggerAction(Of DependencyObject)

	Protected ReadOnly Property Service As TInterface
		Get
			Return Interop.ServiceManager.GetService(Of TInterface)()
		End Get
	End Property
End Class
