''' <summary>
''' Stops playback on the owning player page's view model when triggered.
''' </summary>
Public Class StopPlayingAction
   Inherits PlayerPageAction

   Protected Overrides Sub Invoke(parameter As Object)
      Me.Page.ViewModel.StopPlaying()
   End Sub

End Class
