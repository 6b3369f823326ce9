' Command that logs out through SessionManager.Instance when a user is logged on. CanExecute
' always returns true, and CanExecuteChanged is never raised here.
Imports TalvoMex.I264Player.SilverlightGui.Profile

Public Class LogoutCommand
    Implements System.Windows.Input.ICommand

    Public Function CanExecute(parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
        Return True
    End Function

    Public Sub Execute(parameter As Object) Implements System.Windows.Input.ICommand.Execute
        If SessionManager.Instance.IsLoggedOn Then
            SessionManager.Instance.Logout()
        End If
    End Sub

    Public Event CanExecuteChanged As EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged
End Class
