Imports TalvoMex.I264Player.Silverlight.Hosting
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host

Public Class MiscSettings
    Inherits DispatchObjectImplementerBase
    Implements IMiscSettings


    ''' <summary>
    ''' Holds no state: reads and writes go straight to NewMovieChecker.IsEnabled, so every instance
    ''' of this class sees and changes the same setting.
    ''' </summary>
    Public Property EnableNewMovieNotification() As Boolean Implements IMiscSettings.EnableNewMovieNotification
        Get
            Return NewMovieNotification.NewMovieChecker.IsEnabled
        End Get
        Set(ByVal value As Boolean)
            NewMovieNotification.NewMovieChecker.IsEnabled = value
        End Set
    End Property
End Class
