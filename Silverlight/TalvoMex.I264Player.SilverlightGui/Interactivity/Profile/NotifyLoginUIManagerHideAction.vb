' Reports to LoginUIManager, through its shared OnLoginUIHide method, that the login UI has been
' hidden.
Imports System.Windows
Imports System.Windows.Interactivity

Namespace Interactivity.Profile
Public Class NotifyLoginUIManagerHideAction
    Inherits TriggerAction(Of DependencyObject)

    Protected Overrides Sub Invoke(parameter As Object)
        TalvoMex.I264Player.SilverlightGui.Profile.LoginUIManager.OnLoginUIHide()
    End Sub
End Class
End Namespace
