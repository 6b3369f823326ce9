' Shortcut for host-service actions whose target may be any DependencyObject.
Imports System.Windows
Imports System.Windows.Interactivity

Public MustInherit Class HostServiceAction(Of TServiceInterface As Class)
	Inherits HostServiceAction(Of TServiceInterface, DependencyObject)

End Class
