' Single shared holder of the full-screen state. Toggle flips IsActive, which raises
' IsActiveChanging before the change and IsActiveChanged after it. Toggle then tells the host
' window, fetched on first use, to match the new state. The setter is private, so Toggle is the
' only way to change the state from outside.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Interactivity
Imports System.Windows.Controls
Imports TalvoMex.I264Player.Silverlight.InteropContracts
Imports System.Linq.Expressions

Public NotInheritable Class FullScreenService
	Implements INotifyPropertyChanged
	Private Shared ReadOnly _instance As New FullScreenService
	Private _isActive As New ChangeNotifier(Of Boolean)(False, Function() IsActive, AddressOf OnPropertyChanged)
	Private _windowService As Host.IApplicationWindow

	Public Event IsActiveChanged As EventHandler
	Public Event IsActiveChanging As EventHandler

	Private Sub New()
	End Sub

	Public Shared ReadOnly Property Instance As FullScreenService
		Get
			Return _instance
		End Get
	End Property

	Public Property IsActive As Boolean
		Get
			Return _isActive.Value
		End Get
		Private Set(ByVal value As Boolean)
			' Setting the same value raises no events.
			If _isActive.Value = value Then
				Return
			End If
			RaiseEvent IsActiveChanging(Me, EventArgs.Empty)
			_isActive.Value = value
			RaiseEvent IsActiveChanged(Me, EventArgs.Empty)
		End Set
	End Property

	Public Sub Toggle()
		' Listeners are notified before the host window is told to switch.
		IsActive = Not IsActive
		' The host window service is looked up on the first toggle and reused afterwards.
		If _windowService Is Nothing Then
			_windowService = Interop.ServiceManager.GetService(Of Host.IApplicationWindow)()
		End If
		_windowService.SetFullScreenMode(Me.IsActive)
	End Sub

	Protected Sub OnPropertyChanged(ByVal name As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
	End Sub

	Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
