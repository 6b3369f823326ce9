' Declares the application-level controller that owns the playlist and the player core. It turns
' URLs into playlist items or download tasks, plays or stops them, saves the playing item with
' cancellable progress, and reports buffer progress and download state. Events forward a
' second-instance startup and the end of the trial period.
Namespace Interfaces
    Public Interface IPlayerController
        ''' <summary>
        ''' Creates the player core and the advert and starts the service host; runs once after New.
        ''' </summary>
        Sub DelayedInitialization()

        Function GetPlayerCore() As Components.IPlayerCore

        Function GetDownloadSpeed() As Integer

        Function CreatePlayListItem(url As String) As IPlayListItem

        ReadOnly Property PlayList() As IPlayList

        Sub Play(item As IPlayListItem)

        Function SavePlayingItem(fileName As String) As ICancellableOperationProgress

        Function GetBufferProgress() As Double

        ReadOnly Property IsDownloadCompleted() As Boolean

        Sub DisplayDebugUI()

        ReadOnly Property IsInTrialMode() As Boolean


        Event StartupNextInstance As EventHandler(Of Microsoft.VisualBasic.ApplicationServices.StartupNextInstanceEventArgs)

        Event TrialModeTimeLimitExceeded As EventHandler
        
        Sub PlayUrl(url As String)

        Sub PlayUrl(url As String, startPosition As Double)
        Sub [Stop]()

        Function DownloadUrl(url As String) As IDownloadTask

        ReadOnly Property LocalMovieExtension() As String
    End Interface


End Namespace
