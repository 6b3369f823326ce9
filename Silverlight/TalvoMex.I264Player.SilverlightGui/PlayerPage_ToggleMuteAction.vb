''' <summary>
''' Toggles mute on the page view model when the trigger fires.
''' </summary>
Public Class PlayerPage_ToggleMuteAction
    Inherits PlayerPageAction
    Protected Overrides Sub Invoke(ByVal parameter As Object)
        Page.ViewModel.ToggleMute()
    End Sub
End Class
