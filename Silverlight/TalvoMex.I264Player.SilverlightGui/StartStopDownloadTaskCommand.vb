''' <summary>
''' Stops a Downloading task and starts it in any other state. The command is disabled when there is
''' no task, or when the task is finished or saving.
''' </summary>
Public Class StartStopDownloadTaskCommand
	Inherits DownloadTaskCommandBase

	Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
		If Me.Task Is Nothing Then
			Return False
		End If
		If Me.Task.IsFinished OrElse Me.Task.IsSaving Then
			Return False
		End If
		Return True
	End Function

	Public Overrides Sub Execute(ByVal parameter As Object)
		If Me.Task.State = DownloadManagerFrontEnd.DownloadTaskState.Downloading Then
			Me.Task.Stop()
		Else
			Me.Task.Start()
		End If
	End Sub
End Class
