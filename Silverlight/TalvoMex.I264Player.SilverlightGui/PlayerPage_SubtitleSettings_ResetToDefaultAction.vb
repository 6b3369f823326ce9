''' <summary>
''' Resets the page view model's subtitle settings to their defaults.
''' </summary>
Public Class PlayerPage_SubtitleSettings_ResetToDefaultAction
    Inherits PlayerPageAction
    Protected Overrides Sub Invoke(ByVal parameter As Object)
        Page.ViewModel.ResetSubtitleSettingsToDefault()
    End Sub
End Class
