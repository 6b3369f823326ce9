' Opens the folder containing a task's saved file. The command is available only once the task has
' finished.
Imports TalvoMex.I264Player.Silverlight.InteropContracts

Public Class OpenContainingFolderDownloadTaskCommand
	Inherits DownloadTaskCommandBase

	Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
		If Not MyBase.CanExecute(parameter) Then
			Return False
		End If
		' Unfinished tasks may not have their file on disk, so the command stays disabled until
		' IsFinished.
		If Not Me.Task.IsFinished Then
			Return False
		End If
		Return True
	End Function

	Public Overrides Sub Execute(ByVal parameter As Object)
		Interop.ServiceManager.GetService(Of Host.ILocalFileSystemServices)().OpenFileContainingFolder(Me.Task.SaveFileName)
	End Sub
End Class
