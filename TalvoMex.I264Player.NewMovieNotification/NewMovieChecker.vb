Imports System.Net
Imports log4net
Imports Newtonsoft.Json
Imports TalvoMex.I264Player.Common.Configuration
Imports TalvoMex.I264Player.Common.Diagnostics
Imports TalvoMex.I264Player.NotificationHost

''' <summary>
''' Finds the catalogue's movies newer than the recorded timestamp and shows them through the
''' notification host. The service host runs Check from its autoStart list; the player's GUI
''' switches it on and off and reads the timestamp.
''' </summary>
Public NotInheritable Class NewMovieChecker
    Private Shared ReadOnly Log As ILog = LoggingUtils.GetStaticLog(GetType(NewMovieChecker))

    Private Sub New()
    End Sub

    Private Shared ReadOnly Property Configuration() As NewMovieCheckerConfiguration
        Get
            Return ConfigurationManager.GetConfiguration(Of NewMovieCheckerConfiguration)()
        End Get
    End Property

    ''' <summary>
    ''' Saved at once, so the service host's next check sees it.
    ''' </summary>
    Public Shared Property IsEnabled() As Boolean
        Get
            Return Configuration.Enabled
        End Get
        Set(ByVal value As Boolean)
            Configuration.Enabled = value
            ConfigurationManager.Save()
        End Set
    End Property

    Public Shared Function GetRecordedTimestamp() As Long
        Return Configuration.RecordedTimestamp
    End Function

    ''' <summary>
    ''' Records the time of the catalogue's newest movie and returns the recorded time.
    ''' </summary>
    Public Shared Function UpdateLatestMovieTimestamp() As Long
        Dim movies = GetLatestMovies()
        If movies.Any() Then
            RecordTimestamp(movies.Max(Function(movie) movie.Timestamp))
        End If
        Return GetRecordedTimestamp()
    End Function

    Public Shared Sub Check()
        If Not IsEnabled Then
            Log.Info("New movie notification is off")
            Return
        End If

        Dim recorded As Long = GetRecordedTimestamp()
        Dim newMovies = GetLatestMovies().Where(Function(movie) movie.Timestamp > recorded).ToArray()
        Log.InfoFormat("{0} movies newer than {1}", newMovies.Length, recorded)
        If newMovies.Length > 0 Then
            NotificationLauncher.Launch(Of NewMovieNotificationComponent)(newMovies.Select(Function(movie) movie.Name).ToArray())
            RecordTimestamp(newMovies.Max(Function(movie) movie.Timestamp))
        End If
    End Sub

    Private Shared Function GetLatestMovies() As MovieItem()
        Using client As New WebClient()
            client.Encoding = Text.Encoding.UTF8
            Return JsonConvert.DeserializeObject(Of MovieItem())(client.DownloadString(Configuration.LatestMoviesUrl))
        End Using
    End Function

    Private Shared Sub RecordTimestamp(ByVal timestamp As Long)
        Configuration.RecordedTimestamp = timestamp
        ConfigurationManager.Save()
    End Sub
End Class
