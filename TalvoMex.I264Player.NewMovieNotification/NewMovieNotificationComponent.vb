Imports TalvoMex.I264Player.NotificationHost

''' <summary>
''' Run by the notification host: shows NewMovieNotificationWindow listing the movie names given
''' as arguments, and exits when the window closes.
''' </summary>
Public Class NewMovieNotificationComponent
    Implements INotificationComponent

    Public Function Run(ByVal args() As String) As Integer Implements INotificationComponent.Run
        Using window As New NewMovieNotificationWindow()
            window.SetMovies(args.Select(Function(name) New MovieItem With {.Name = name}))
            Application.Run(window)
        End Using
        Return 0
    End Function
End Class
