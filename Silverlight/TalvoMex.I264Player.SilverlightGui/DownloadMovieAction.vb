' Starts downloads for a movie's selected episode group. Invoke first sends the server a request
' naming the movie and its episodes, and raises NotEnoughCoins if the server refuses. Otherwise
' DoDownloadMovie asks the user where to save. It then fetches episode URLs one at a time, each
' URL's completion handler fetching the next. Each URL becomes a stopped task in the MEF-imported
' DownloadTaskStorage, and AddTaskSuccess is raised after the last URL arrives.
Imports TalvoMex.I264Player.SilverlightGui.Data
Imports TalvoMex.I264Player.SilverlightGui.PlayListServices
Imports TalvoMex.I264Player.SilverlightGui.WebUtils
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host
Imports System.Windows
Imports System.Windows.Interactivity
Imports TalvoMex.I264Player.SilverlightGui.DownloadManagerFrontEnd

Public Class DownloadMovieAction
	Inherits TriggerAction(Of DependencyObject)

	Public Event NotEnoughCoins As EventHandler
	Public Event AddTaskSuccess As EventHandler

	''' <summary>
	''' Filled by the constructor's SatisfyImports call; the Lazy is resolved only when the first
	''' task is stored.
	''' </summary>
	<ComponentModel.Composition.Import>
	Public Property DownloadTaskStorage As Lazy(Of DownloadTaskStorage)

	Private Shared Sub OnEpisodeGroupChanged(ByVal o As DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
		Dim that = CType(o, DownloadMovieAction)
		If that IsNot Nothing Then
			that.OnEpisodeGroupChanged(CType(e.OldValue, MovieEpisodeGroup), CType(e.NewValue, MovieEpisodeGroup))
		End If
	End Sub

	''' <summary>
	''' Empty hook for subclasses; the shared callback above forwards the old and new values here.
	''' </summary>
	Protected Overridable Sub OnEpisodeGroupChanged(ByVal oldValue As MovieEpisodeGroup, ByVal newValue As MovieEpisodeGroup)
	End Sub

	Public Property EpisodeGroup As MovieEpisodeGroup
		Get
			Return CType(GetValue(EpisodeGroupProperty), MovieEpisodeGroup)
		End Get
		Set(ByVal value As MovieEpisodeGroup)
			SetValue(EpisodeGroupProperty, value)
		End Set
	End Property
	Public Shared ReadOnly EpisodeGroupProperty As DependencyProperty = DependencyProperty.Register("EpisodeGroup", GetType(MovieEpisodeGroup), GetType(DownloadMovieAction), New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnEpisodeGroupChanged))

	Private Shared Sub OnMovieItemChanged(ByVal o As DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
		Dim that = CType(o, DownloadMovieAction)
		If that IsNot Nothing Then
			that.OnMovieItemChanged(CType(e.OldValue, MovieItem), CType(e.NewValue, MovieItem))
		End If
	End Sub

	''' <summary>
	''' Empty hook for subclasses, called with the old and new MovieItem.
	''' </summary>
	Protected Overridable Sub OnMovieItemChanged(ByVal oldValue As MovieItem, ByVal newValue As MovieItem)
	End Sub

	Public Property MovieItem As MovieItem
		Get
			Return CType(GetValue(MovieItemProperty), MovieItem)
		End Get
		Set(ByVal value As MovieItem)
			SetValue(MovieItemProperty, value)
		End Set
	End Property
	Public Shared ReadOnly MovieItemProperty As DependencyProperty = DependencyProperty.Register("MovieItem", GetType(MovieItem), GetType(DownloadMovieAction), New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnMovieItemChanged))

	''' <summary>
	''' Replaces every invalid path character, plus "/", "\", ":", "*" and "?", with "_", so "Ep 1/2" becomes "Ep
	''' 1_2".
	''' </summary>
	Private Function SanitizeFileName(ByVal fileName As String) As String
		Return Text.RegularExpressions.Regex.Replace(fileName, String.Format("[{0}]", Text.RegularExpressions.Regex.Escape(New String(IO.Path.GetInvalidPathChars) & "/\:*?")), "_")
	End Function

	Private Sub DoDownloadMovie()
		Dim movie = Me.MovieItem
		Dim selectedGroup = Me.EpisodeGroup
		' Each (key, id) pair becomes one queued item named after the movie plus the key, so movie
		' "Foo" with key "Ep 1" gives "Foo Ep 1".
		Dim episodes As New Queue(Of PlayListItem)(selectedGroup.IndividualEpisodeNameIdList.Select(Function(pair) New PlayListItem(movie, movie.Name & " " & pair.Key, pair.Value)))

		Dim localFileSystemServicesService = Interop.ServiceManager.GetService(Of ILocalFileSystemServices)()
		Dim downloadManagerService = Interop.ServiceManager.GetService(Of IDownloadManager)()

		' Request where to save the movie
		Dim fileExt = downloadManagerService.LocalMovieExtension
		' Several episodes need a folder and each file is named from its episode; a single episode
		' gets a save-file dialog instead. With no episodes, First throws.
		Dim chooseDirectory = episodes.Count > 1
		Dim dest As String = Nothing
		If chooseDirectory Then
			dest = localFileSystemServicesService.BrowseForDirectory()
		Else
			dest = localFileSystemServicesService.BrowseForSaveFile(String.Format("I264 Movie(*{0})|*{0}", fileExt), SanitizeFileName(episodes.First.DisplayName) & fileExt)
		End If
		If String.IsNullOrEmpty(dest) Then
			' User canceled browsing
			Return
		End If

		' For each episode, get download url and initiate the download
		For Each episode In episodes
			AddHandler episode.GetUrlCompleted,
				Sub(sender As Object, e As GetUrlCompletedEventArgs)
					DownloadTaskFrontEnd.CreateTaskAsync(e.Url, Observer.Create(Of IDownloadTaskInterop)(
						Sub(task As IDownloadTaskInterop)
							' In folder mode the path is folder plus sanitized name plus
							' extension, for example dest\Foo Ep 2 plus the extension. In
							' single-file mode it is the chosen file as is.
							Dim newTask = DownloadTaskFrontEnd.Create(episode.DisplayName, e.Url, If(chooseDirectory, IO.Path.Combine(dest, SanitizeFileName(episode.DisplayName) & fileExt), dest), task)
							' Tasks are stored stopped, so nothing downloads until a task is
							' started.
							newTask.Stop()
							Me.DownloadTaskStorage.Value.Tasks.Add(newTask)
						End Sub))

					' Initial next one
					If episodes.Count > 0 Then
						episodes.Dequeue.TryGetUrl(Nothing)
					Else
						RaiseEvent AddTaskSuccess(Me, EventArgs.Empty)
					End If
				End Sub
		Next
		episodes.Dequeue.TryGetUrl(Nothing)
	End Sub

	Protected Overrides Sub Invoke(ByVal parameter As Object)
		Debug.Assert(Me.MovieItem IsNot Nothing)
		Debug.Assert(Me.EpisodeGroup IsNot Nothing)
		' Episode ids are concatenated with no separator before being placed into the DownloadInit
		' URL.
		WebUtils.WebUtils.MakeRequestAsync(String.Format(My.Resources.Urls.DownloadInit, MovieItem.Id, String.Join("", Me.EpisodeGroup.IndividualEpisodeNameIdList.Select(Function(pair) pair.Value).ToList)), True).Subscribe(
			Sub(s)
				' Only this exact trimmed reply stops the flow; any other reply proceeds to the
				' download.
				If s.Trim.Equals("NotEnoughCoins") Then
					RaiseEvent NotEnoughCoins(Me, EventArgs.Empty)
					Return
				End If
				DoDownloadMovie()
			End Sub,
			Sub(ex As Exception)
				' On failure neither event is raised; only a debug assertion reports it.
				Debug.Assert(False, "Can't initiate download: " & ex.ToString)
			End Sub
		)

	End Sub

	Public Sub New()
		' Resolves the Import on DownloadTaskStorage; DoDownloadMovie depends on it being set.
		CompositionManager.SatisfyImports(Me)
	End Sub
End Class
