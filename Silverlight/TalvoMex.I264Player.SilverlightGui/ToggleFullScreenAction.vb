Imports System
Imports System.Windows
Imports System.Windows.Interactivity

Public Class ToggleFullScreenAction : Inherits TriggerAction(Of UIElement)

    ''' <summary>
    ''' This is shared, so the one-second debounce applies across every instance of this action.
    ''' </summary>
    Private Shared _lastToggleTime As DateTime = DateTime.MinValue

    Protected Overrides Sub Invoke(ByVal o As Object)
        ' Block immediate toggle operation since Silverlight resets the 
        ' button state while window is dragging.
        ' http://wiki.silverlight.net/Cool-Silverlight-Full-Screen-Mode
        If (DateTime.Now - _lastToggleTime).TotalSeconds < 1 Then
            Return
        Else
            _lastToggleTime = DateTime.Now
        End If

        FullScreenService.Instance.Toggle()
    End Sub
End Class
