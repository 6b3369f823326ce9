''' <summary>
''' Asks the page view model to restart the player core.
''' </summary>
Public Class PlayerPage_RestartPlayerCoreAction
    Inherits PlayerPageAction
    Protected Overrides Sub Invoke(ByVal parameter As Object)
        Page.ViewModel.RestartPlayerCore()
    End Sub
End Class
