''' <summary>
''' Asks the page view model to apply the current subtitle settings.
''' </summary>
Public Class PlayerPage_SubtitleSettings_ApplyAction
    Inherits PlayerPageAction
    Protected Overrides Sub Invoke(ByVal parameter As Object)
        Page.ViewModel.ApplySubtitleSettings()
    End Sub
End Class
