' Host contract exposing one read-write flag, EnableNewMovieNotification.
Namespace Host

    Public Interface IMiscSettings
        Property EnableNewMovieNotification() As Boolean
  
    End Interface
End Namespace
