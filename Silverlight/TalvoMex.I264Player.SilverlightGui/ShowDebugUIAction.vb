' Asks the host's miscellaneous services to open the debug UI when triggered.
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host

Public Class ShowDebugUIAction
   Inherits InteropAction(Of IMiscServices)

   Protected Overrides Sub Invoke(parameter As Object)
      Me.Service.ShowDebugUI()
   End Sub

End Class
