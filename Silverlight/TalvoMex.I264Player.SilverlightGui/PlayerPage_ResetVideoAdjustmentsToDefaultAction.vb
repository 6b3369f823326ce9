''' <summary>
''' Resets the page view model's video adjustments to their defaults.
''' </summary>
Public Class PlayerPage_ResetVideoAdjustmentsToDefaultAction
    Inherits PlayerPageAction
    Protected Overrides Sub Invoke(ByVal parameter As Object)
        Page.ViewModel.ResetVideoAdjustmentsToDefault()
    End Sub
End Class
