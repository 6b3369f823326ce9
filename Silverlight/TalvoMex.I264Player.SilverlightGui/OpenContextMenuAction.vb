' Opens the ContextMenu that ContextMenuService assigns to the action's Target. Throws
' InvalidOperationException when the target has none.
Imports System.Windows
Imports System.Windows.Interactivity
Imports System.Windows.Controls
Imports TalvoMex.I264Player.Silverlight.InteropContracts
Public Class OpenContextMenuAction
    Inherits TargetedTriggerAction(Of DependencyObject)

    Protected Overrides Sub Invoke(ByVal parameter As Object)
        Dim menu As ContextMenu = ContextMenuService.GetContextMenu(Target)
        If menu Is Nothing Then
            Throw New InvalidOperationException("The target doesn't have associated context menu.")
        End If
        menu.IsOpen = True
    End Sub

End Class
