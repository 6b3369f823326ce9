' Base for ICommands that act on one download task, with the task set as a dependency property.
' Setting Task copies it into a WithEvents field so the task's PropertyChanged is handled.
' CanExecuteChanged is raised when the task is replaced and whenever its State changes, so bound
' controls re-query CanExecute. Subclasses supply Execute and narrow CanExecute.
Imports System.ComponentModel
Imports System.Windows

Public MustInherit Class DownloadTaskCommandBase
	Inherits DependencyObject
	Implements Input.ICommand

	''' <summary>
	''' With WithEvents, assigning this field moves the PropertyChanged subscription from the old
	''' task to the new one.
	''' </summary>
	Private WithEvents _task As DownloadManagerFrontEnd.DownloadTaskFrontEnd

	Public Event CanExecuteChanged As EventHandler Implements Input.ICommand.CanExecuteChanged

	Public MustOverride Sub Execute(ByVal parameter As Object) Implements Input.ICommand.Execute

	Public Property Task As DownloadManagerFrontEnd.DownloadTaskFrontEnd
		Get
			Return CType(GetValue(TaskProperty), DownloadManagerFrontEnd.DownloadTaskFrontEnd)
		End Get
		Set(ByVal value As DownloadManagerFrontEnd.DownloadTaskFrontEnd)
			SetValue(TaskProperty, value)
		End Set
	End Property
	Public Shared ReadOnly TaskProperty As DependencyProperty = DependencyProperty.Register("Task", GetType(DownloadManagerFrontEnd.DownloadTaskFrontEnd), GetType(DownloadTaskCommandBase), New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnTaskChanged))

	Private Shared Sub OnTaskChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
		Dim that = CType(o, DownloadTaskCommandBase)
		If that IsNot Nothing Then
			that.OnTaskChanged(CType(e.OldValue, DownloadManagerFrontEnd.DownloadTaskFrontEnd), CType(e.NewValue, DownloadManagerFrontEnd.DownloadTaskFrontEnd))
		End If
	End Sub

	Protected Overridable Sub OnTaskChanged(ByVal oldValue As DownloadManagerFrontEnd.DownloadTaskFrontEnd, ByVal newValue As DownloadManagerFrontEnd.DownloadTaskFrontEnd)
		Me._task = newValue
		OnCanExecuteChanged()
	End Sub

	Public Overridable Function CanExecute(ByVal parameter As Object) As Boolean Implements Input.ICommand.CanExecute
		Return Me.Task IsNot Nothing
	End Function

	Protected Sub OnCanExecuteChanged()
		RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
	End Sub

	Private Sub _task_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles _task.PropertyChanged
		' Only State changes re-query the command; other property changes are ignored.
		If e.PropertyName.Equals("State") Then
			OnCanExecuteChanged()
		End If
	End Sub
End Class
