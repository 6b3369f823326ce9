' Trigger action that writes a debug trace line and then calls Save on the ISettingManager service
' from ServiceManager, ignoring its parameter.
Imports System
Imports System.Windows
Imports System.Windows.Interactivity
Imports System.Windows.Threading
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host
Imports TalvoMex.I264Player.SilverlightGui.Interop
Public Class SaveSettingsAction
    Inherits TriggerAction(Of DependencyObject)

    Public Sub New()

    End Sub
    Protected Overrides Sub Invoke(ByVal parameter As Object)
        Debug.WriteLine("SaveSettingsAction")

        ServiceManager.GetService(Of ISettingManager)().Save()
    End Sub

End Class
