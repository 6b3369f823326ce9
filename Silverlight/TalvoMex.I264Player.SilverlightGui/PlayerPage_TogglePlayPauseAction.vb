''' <summary>
''' Toggles between play and pause on the page view model.
''' </summary>
Public Class PlayerPage_TogglePlayPauseAction
    Inherits PlayerPageAction
    Protected Overrides Sub Invoke(ByVal parameter As Object)
        Page.ViewModel.TogglePlayPause()
    End Sub
End Class
