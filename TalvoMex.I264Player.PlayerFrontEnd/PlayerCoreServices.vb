' Connects a hosted front end to an underlying player component. It exposes that component through
' IPlayerCore, forwards playback, audio, track and picture calls to it, and relays its events to a
' script-side event sink. The constructor queues creation of the video container window on the
' main window's message loop. Initialize must run after that queued call, because it hands the
' container's panel to the player and starts a half-second status timer. Status, state changes and
' track info all leave through _eventSink, while shutdown notifies closing observers, stops
' playback and then tears down the windows, the player and the application on the UI thread.
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Interfaces
Imports TalvoMex.I264Player.Silverlight.Hosting
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Silverlight
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Structures
Imports System.Drawing.Text
Imports System.Windows.Forms
Imports Newtonsoft.Json

Friend Class PlayerCoreServices
	Inherits DispatchObjectImplementerBase
	Implements IPlayerCore

	' Flag: Whether Close() has been called.
	Private _closed As Boolean
	''' <summary>
	''' WithEvents fields wire the Handles clauses below, so assigning a new instance moves the
	''' event subscriptions to it.
	''' </summary>
	Private WithEvents _controller As IPlayerController
	Private WithEvents _playerCore As I264Player.Common.Interfaces.Components.IPlayerCore
	Private WithEvents _playList As IPlayList
	Private WithEvents _window As SilverlightFrontEndWindow
	Private WithEvents _containerWindow As VideoContainerWindow
	''' <summary>
	''' Starts as a no-op sink so every _eventSink call is valid before a real sink is set;
	''' SetEventSink(Nothing) restores this default.
	''' </summary>
	Private _eventSink As IPlayerCoreEventSink = New NullEventSink
	''' <summary>
	''' Passed to FrontEndUtils on every layout; reset to 0 whenever playback starts from Opening or
	''' Stopped.
	''' </summary>
	Private _aspectRatio As Double
	''' <summary>
	''' Set only by SetVideoAreaMargin, which clamps each side to zero or more.
	''' </summary>
	Public ReadOnly Property OwnerMargin() As Padding
		Get
			Return _ownerMargin
		End Get
	End Property
	Private _ownerMargin As Padding
	''' <summary>
	''' Emits a single Nothing value and is then disposed inside Shutdown.
	''' </summary>
	Private _closingObservable As GenericObservable(Of Object) = New GenericObservable(Of Object)

	''' <summary>
	''' Region changes are applied to the main window, not to the video container.
	''' </summary>
	Public Sub AddRegion(ByVal rectangle As Rectangle)
		_window.AddRegion(rectangle)
	End Sub
	Public Sub RemoveRegion(ByVal rectangle As Rectangle)
		_window.RemoveRegion(rectangle)
	End Sub

	Public Sub OnFullScreenVideoAreaMouseMove()
		_eventSink.OnFullScreenVideoAreaMouseMove()
	End Sub

	''' <summary>
	''' Created in Initialize, fires every 500 ms on a thread-pool thread to run UpdateStatus, and
	''' is disposed when the main window closes.
	''' </summary>
	Private WithEvents _updateStatusTimer As Threading.Timer

	''' <summary>
	''' Runs on the main window's UI thread through BeginInvoke. It alternates Visible = True with
	''' Hide and pumps messages with DoEvents after each step, so the form has been shown and ends
	''' hidden.
	''' </summary>
	Private Sub CreateVideoContainer()
		_containerWindow = New VideoContainerWindow()
		_containerWindow.SetMainWindow(_window)

		_containerWindow.Hide()
		Application.DoEvents()
		_containerWindow.Visible = True
		_containerWindow.Hide()
		Application.DoEvents()
		_containerWindow.Visible = True
		_containerWindow.Hide()
		Application.DoEvents()
	End Sub

	''' <summary>
	''' The container window is built asynchronously, so _containerWindow stays Nothing until the
	''' queued call has run.
	''' </summary>
	Public Sub New(ByVal window As SilverlightFrontEndWindow)
		If window Is Nothing Then
			Throw New ArgumentNullException("window", "window is nothing.")
		End If

		Me._window = window
		_window.BeginInvoke(DirectCast(AddressOf CreateVideoContainer, MethodInvoker))
	End Sub

	''' <summary>
	''' Negative sides are clamped to zero; for example (-5, 10, 0, -1) stores Padding(0, 10, 0, 0).
	''' </summary>
	Public Sub SetVideoAreaMargin(ByVal left As Integer, ByVal top As Integer, ByVal right As Integer, ByVal bottom As Integer) Implements IPlayerCore.SetVideoAreaMargin
		left = Math.Max(0, left)
		right = Math.Max(0, right)

		top = Math.Max(0, top)
		bottom = Math.Max(0, bottom)

		Me._ownerMargin = New Padding(left, top, right, bottom)
	End Sub

	''' <summary>
	''' Called from the timer thread and from the UI thread. Fields are copied to locals first so
	''' the null checks and later uses see the same objects even if FormClosed clears _playerCore
	''' meanwhile.
	''' </summary>
	Private Sub UpdateStatus()
		Dim mplayer As I264Player.Common.Interfaces.Components.IPlayerCore = Me._playerCore
		Dim video As VideoContainerWindow = Me._containerWindow
		If mplayer Is Nothing Then
			Return
		End If
		If video Is Nothing Then
			Return
		End If

		' BufferingTimeOut is reported even though IsVideoPresent excludes it, and its position is
		' sent as 0.
		If (IsVideoPresent) OrElse mplayer.State = PlayerState.BufferingTimeOut Then
			Dim position As Double = If(IsVideoPresent, mplayer.Position, 0)
			Dim downloadSpeed As Integer = GetDownloadSpeed
			Dim downloadCompleted As Boolean = Me.IsDownloadCompleted

			' NaN marks "no buffer progress" and suppresses UpdateBufferProgress; a real value is
			' fetched only while Buffering or BufferingTimeOut.
			Dim bufferProgress As Double = If(mplayer.State = PlayerState.Buffering OrElse mplayer.State = PlayerState.BufferingTimeOut, GetBufferProgress(), Double.NaN)

			' Values are gathered on the calling thread, but the sink calls are posted to the
			' container window's UI thread.
			video.BeginInvoke(Sub()
												_eventSink.UpdatePlayStatus(position, downloadSpeed, downloadCompleted)

												If Not [Double].IsNaN(bufferProgress) Then
													_eventSink.UpdateBufferProgress(bufferProgress)
												End If
											End Sub)
		End If
	End Sub

	''' <summary>
	''' Requires CreateVideoContainer to have run, otherwise panVideoContainer cannot be reached.
	''' The timer's first tick comes 500 ms after this call.
	''' </summary>
	Public Sub Initialize(ByVal services As IPlayerController) Implements IPlayerCore.Initialize
		Me._controller = services
		Me._playList = services.PlayList
		Me._playerCore = services.GetPlayerCore()

		_playerCore.Initialize(_containerWindow.panVideoContainer)

		_updateStatusTimer = New System.Threading.Timer(Sub() UpdateStatus(), Nothing, 500, 500)
	End Sub

	''' <summary>
	''' The screen saver is disabled on entering Playing and re-enabled on leaving it. For example,
	''' Playing to Paused passes True. This runs before the thread check, so a marshalled event
	''' toggles it again with the same value.
	''' </summary>
	Private Sub _playerCore_StateChanged(ByVal sender As Object, ByVal e As PlayerStateChangedEventArgs) Handles _playerCore.StateChanged
		If e.NewState = PlayerState.Playing OrElse e.OldState = PlayerState.Playing Then
			FrontEndUtils.ToggleScreenSaverEnable(Not (e.NewState = PlayerState.Playing))
		End If

		' BeginInvoke needs a window handle, so events arriving before the handle exists are
		' dropped.
		If _window.IsHandleCreated = False Then
			'not yet available
			Return
		End If

		' Re-posts this same handler to the UI thread with the original arguments, then returns so
		' the rest runs only there.
		If _window.InvokeRequired Then
			_window.BeginInvoke(New EventHandler(Of PlayerStateChangedEventArgs)(AddressOf _playerCore_StateChanged), sender, e)
			Return
		End If

		' A fresh start (Opening or Stopped to Playing) clears the aspect ratio before layout,
		' while resuming from Paused or Buffering keeps the current one.
		If e.NewState = PlayerState.Playing OrElse e.NewState = PlayerState.BufferingTimeOut Then
			If e.OldState = PlayerState.Opening OrElse e.OldState = PlayerState.Stopped Then
				Me._aspectRatio = 0
			End If
			LayoutVideoPlayArea()
		End If

		_eventSink.OnStateChanged(e.OldState, e.NewState)
		UpdateStatus()

		' Track info is fetched only on the first Opening to Playing transition, on a pool thread,
		' because GetAndSendTrackInfo sleeps and retries.
		If e.OldState = PlayerState.Opening AndAlso e.NewState = PlayerState.Playing Then
			Threading.ThreadPool.QueueUserWorkItem(AddressOf GetAndSendTrackInfo)
		End If

		If _window.Visible Then
			_window.UpdateRegion()
		End If
	End Sub

	''' <summary>
	''' Accepts BufferingTimeOut as well as Playing, Paused and Buffering, unlike IsVideoPresent. A
	''' minimized window always yields False.
	''' </summary>
	Public ReadOnly Property ShouldDisplayVideoArea() As Boolean
		Get
			If _playerCore Is Nothing Then
				Return False
			End If

			If _window.WindowState = System.Windows.Forms.FormWindowState.Minimized Then
				Return False
			End If

			If _playerCore.State <> PlayerState.Playing AndAlso _playerCore.State <> PlayerState.BufferingTimeOut AndAlso _playerCore.State <> PlayerState.Paused AndAlso _playerCore.State <> PlayerState.Buffering Then
				Return False
			End If
			Return True
		End Get
	End Property

	''' <summary>
	''' Clearing Anchor stops WinForms from resizing the panel with its parent, so the position
	''' comes only from FrontEndUtils.
	''' </summary>
	Private Sub LayoutVideoPlayArea()
		_containerWindow.panVideoContainer.Anchor = Nothing
		FrontEndUtils.LayoutVideoPlayArea(_playerCore, _aspectRatio, _containerWindow, _containerWindow.panVideoContainer)
	End Sub

	Public ReadOnly Property ContainerWindow() As VideoContainerWindow
		Get
			Return _containerWindow
		End Get
	End Property


	Public ReadOnly Property Window() As SilverlightFrontEndWindow
		Get
			Return _window
		End Get
	End Property

	''' <summary>
	''' Only a user close of the container is forwarded, posted asynchronously as a close of the
	''' main window; other close reasons are left alone.
	''' </summary>
	Private Sub _containerWindow_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles _containerWindow.FormClosing
		If e.CloseReason = CloseReason.UserClosing Then
			_window.BeginInvoke(New MethodInvoker(
												Sub()
													_window.Close()
												End Sub
			))
		End If
	End Sub

	''' <summary>
	''' A double click is detected on MouseUp as a left button with Clicks = 2.
	''' </summary>
	Private Sub _containerWindow_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles _containerWindow.MouseUp
		If e.Button = System.Windows.Forms.MouseButtons.Left AndAlso e.Clicks = 2 Then
			_eventSink.OnVideoAreaDoubleClick()
		End If
	End Sub

	''' <summary>
	''' The Static flag turns every call after the first into a no-op. Invoke is synchronous, so
	''' closing observers are notified before Stop runs, and the teardown is queued afterwards.
	''' </summary>
	Public Sub Shutdown() Implements IPlayerCore.Shutdown
		Static shutdownStarted As Boolean = False
		If shutdownStarted Then
			Return
		End If

		shutdownStarted = True

		_window.Invoke(Sub()
										_closingObservable.SendNext(Nothing)
										_closingObservable.Dispose()
									End Sub)
		Me.Stop()

		_window.BeginInvoke(New MethodInvoker(
			Sub()
				Log.Debug("Shutdown start")

				' The video area is force-hidden and messages are pumped before the windows are
				' hidden, so the player is disposed only once nothing is showing.
				_window.ForceHideVideoArea = True
				System.Windows.Forms.Application.DoEvents()

				_containerWindow.Hide()
				_window.Hide()


				System.Windows.Forms.Application.DoEvents()

				_playerCore.Dispose()
				' Exits the application's message loops after the player is disposed.
				System.Windows.Forms.Application.Exit()

				Log.Debug("Shutdown end")
			End Sub))
	End Sub

	Private Sub _containerWindow_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles _containerWindow.Resize
		LayoutVideoPlayArea()
	End Sub

	Private Sub _playList_Updated(ByVal sender As Object, ByVal e As PlayListUpdatedEventArgs) Handles _playList.Updated
	End Sub

	''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
	'' IPlayerCore members
	''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
	Public Property Position() As Double Implements IPlayerCore.Position
		Get
			Try
				Return _playerCore.Position
			Catch ex As Exception
				Throw
			End Try
		End Get
		Set(ByVal value As Double)
			_playerCore.Position = value
		End Set
	End Property

	Public Sub SetEventSink(ByVal sink As I264Player.Silverlight.InteropContracts.Silverlight.IPlayerCoreEventSink) Implements IPlayerCore.SetEventSink
		' Nothing is replaced by the no-op sink, so later sink calls need no null checks.
		If sink Is Nothing Then
			sink = New NullEventSink
		End If
		Dim scriptObj As ScriptObject = Nothing
		If ScriptObject.TryUnwrapTypedObject(Of ScriptObject)(sink, scriptObj) Then
			'don't block javascript operation on main thread
			scriptObj.OneWayInvoke = True
		End If

		Me._eventSink = sink
	End Sub


	Public ReadOnly Property State() As PlayerState Implements IPlayerCore.State
		Get
			Return _playerCore.State
		End Get
	End Property

	Public ReadOnly Property TotalDuration() As Double Implements IPlayerCore.TotalDuration
		Get
			Try
				Return _playerCore.TotalDuration
			Catch ex As Exception
				Throw
			End Try
		End Get
	End Property

	''' <summary>
	''' Does nothing when there is no player or the state is not Playing, Paused or Buffering.
	''' </summary>
	Public Sub TogglePlayPause() Implements IPlayerCore.TogglePlayPause
		If _playerCore Is Nothing Then
			Return
		End If
		If _playerCore.State <> PlayerState.Playing _
		 AndAlso _playerCore.State <> PlayerState.Paused _
		 AndAlso _playerCore.State <> PlayerState.Buffering Then

			Return
		End If

		_playerCore.TogglePause()
	End Sub

	''' <summary>
	''' Clearing _playerCore makes IsVideoPresent and UpdateStatus return early, and the timer is
	''' stopped so no more ticks arrive. The container is hidden only if its handle exists.
	''' </summary>
	Private Sub _window_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles _window.FormClosed
		Me._closed = True
		'release powerplayer reference
		SetEventSink(Nothing)

		If Not _containerWindow Is Nothing AndAlso _containerWindow.IsHandleCreated Then
			_containerWindow.Hide()
		End If

		If Not Me._playerCore Is Nothing Then
			Me._playerCore.Dispose()
			Me._playerCore = Nothing
		End If

		If Not Me._updateStatusTimer Is Nothing Then
			Me._updateStatusTimer.Dispose()
			Me._updateStatusTimer = Nothing
		End If
	End Sub

	Public Property IsMuted() As Boolean Implements IPlayerCore.IsMuted
		Get
			Return _playerCore.Muted
		End Get
		Set(value As Boolean)
			_playerCore.Muted = value
		End Set
	End Property

	Public Property Volume() As Double Implements IPlayerCore.Volume
		Get
			Return _playerCore.Volume
		End Get
		Set(value As Double)
			_playerCore.Volume = value
		End Set
	End Property

	Public Sub ToggleMute() Implements IPlayerCore.ToggleMute
		_playerCore.ToggleMute()
	End Sub

	''' <summary>
	''' Buffer progress, download speed and download completion come from the controller rather than
	''' the player component.
	''' </summary>
	Public Function GetBufferProgress() As Double Implements IPlayerCore.GetBufferProgress
		Return _controller.GetBufferProgress()
	End Function

	Public Function GetDownloadSpeed() As Integer Implements IPlayerCore.GetDownloadSpeed
		Return _controller.GetDownloadSpeed()
	End Function

	Public ReadOnly Property IsDownloadCompleted() As Boolean Implements IPlayerCore.IsDownloadCompleted
		Get
			Return _controller.IsDownloadCompleted
		End Get
	End Property

	''' <summary>
	''' False once _playerCore is cleared. BufferingTimeOut does not count as video present.
	''' </summary>
	Private ReadOnly Property IsVideoPresent() As Boolean
		Get
			' Reads the field once so the null check and the state checks apply to the same
			' instance.
			Dim core As I264Player.Common.Interfaces.Components.IPlayerCore = _playerCore
			If core Is Nothing OrElse (core.State <> PlayerState.Playing AndAlso core.State <> PlayerState.Buffering AndAlso core.State <> PlayerState.Paused) Then
				Return False
			End If

			Return True
		End Get
	End Property

	''' <summary>
	''' Runs on a pool thread. Each pass sleeps 500 ms, then tries to collect and send track info.
	''' An exception repeats the loop, and the loop ends after the first successful send or once
	''' video is no longer present.
	''' </summary>
	Private Sub GetAndSendTrackInfo(ByVal state As Object)
		While IsVideoPresent
			System.Threading.Thread.Sleep(500)

			Try
				Dim audioTracksJson As String = GetJsonSerializedAudioTrackInfoList()
				Dim subTracksJson As String = GetJsonSerializedSubtitleTrackInfoList()
				Dim currentAudio As Integer = _playerCore.CurrentAudioTrackId
				Dim currentSub As Integer = _playerCore.CurrentSubtitleTrackId

				'guard against changing tracks
				Dim audioInfoCount As Integer = _playerCore.GetAudioInfos().Length
				' The audio id is capped at the last index, so an id of 3 with two audio tracks is
				' sent as 1; with no tracks it becomes -1.
				If currentAudio > audioInfoCount - 1 Then
					currentAudio = audioInfoCount - 1
				End If

				_eventSink.OnTrackInfoUpdated(audioTracksJson, subTracksJson, currentAudio, currentSub)
			Catch ex As Exception
				'keep trying until we succeed
				Continue While
			End Try

			'success
			Exit While
		End While
	End Sub

	''' <summary>
	''' Builds the JSON array by hand. The numbers are written raw, while each string goes through
	''' JsonConvert.ToString, which adds quotes and escapes. A Nothing list and an empty list both
	''' give "[]".
	''' </summary>
	Private Function TrackInfoListToJson(ByVal list As IEnumerable(Of TrackInfo)) As String
		If list Is Nothing Then
			Return "[]" 'empty array
		End If

		Dim items As String() = (From info As TrackInfo In list
														Select String.Format("{{""TrackId"":{0},""Type"":{1},""Name"":{2},""Language"":{3},""LanguageDisplayName"":{4}}}",
																								 info.TrackId, CInt(info.Type), JsonConvert.ToString(info.Name), JsonConvert.ToString(info.Language), JsonConvert.ToString(info.LanguageDisplayName))).ToArray()

		Return String.Format("[{0}]", String.Join(",", items))
	End Function

	Public Function GetJsonSerializedAudioTrackInfoList() As String Implements IPlayerCore.GetJsonSerializedAudioTrackInfoList
		Dim list As IEnumerable(Of TrackInfo) = _playerCore.GetAudioInfos()
		Return TrackInfoListToJson(list)
	End Function

	Public Function GetJsonSerializedSubtitleTrackInfoList() As String Implements IPlayerCore.GetJsonSerializedSubtitleTrackInfoList
		Dim list As IEnumerable(Of TrackInfo) = _playerCore.GetSubtitleInfos()
		Return TrackInfoListToJson(list)
	End Function

	Public Property CurrentAudioTrackId As Integer Implements IPlayerCore.CurrentAudioTrackId
		Get
			Return _playerCore.CurrentAudioTrackId
		End Get
		Set(value As Integer)
			_playerCore.CurrentAudioTrackId = value
		End Set
	End Property

	Public Property CurrentSubtitleTrackId As Integer Implements IPlayerCore.CurrentSubtitleTrackId
		Get
			Return _playerCore.CurrentSubtitleTrackId
		End Get
		Set(value As Integer)
			_playerCore.CurrentSubtitleTrackId = value
		End Set
	End Property

	Public ReadOnly Property SubtitleSettings() As ISubtitleSettings Implements IPlayerCore.SubtitleSettings
		Get
			Return New SubtitleSettingsWrapper(
				Function() _playerCore.SubtitleSettings
			)
		End Get
	End Property

	''' <summary>
	''' Runs on a pool thread. Each font family is disposed after its name is read, and names that
	''' throw are skipped. The sorted names are joined with "|||" and sent to the sink in one call.
	''' </summary>
	Private Sub GetAndSendFontList(ByVal state As Object)
		Dim fontNames As New List(Of String)
		Using installedFontCollection As New InstalledFontCollection()
			For Each currentFamily As FontFamily In installedFontCollection.Families
				Using currentFamily
					Try
						fontNames.Add(currentFamily.Name)
					Catch ex As Exception
						'ignore problematic fonts
						Continue For
					End Try
				End Using
			Next
		End Using
		fontNames.Sort()
		_eventSink.OnGotFontList(String.Join("|||", fontNames.ToArray()))
	End Sub

	Public Sub GetFontListAsync() Implements IPlayerCore.GetFontListAsync
		System.Threading.ThreadPool.QueueUserWorkItem(AddressOf GetAndSendFontList)
	End Sub

	Public Sub PlayUrl(ByVal url As String) Implements IPlayerCore.PlayUrl
		_controller.PlayUrl(url)
	End Sub

	Public Sub PlayUrl(ByVal url As String, ByVal startPosition As Double) Implements IPlayerCore.PlayUrl
		_controller.PlayUrl(url, startPosition)
	End Sub

	Public Sub [Stop]() Implements IPlayerCore.Stop
		_controller.Stop()
	End Sub

	''' <summary>
	''' The setter logs the new value before applying it to the main window.
	''' </summary>
	Public Property ForceHideVideoArea() As Boolean Implements IPlayerCore.ForceHideVideoArea
		Get
			Return _window.ForceHideVideoArea
		End Get
		Set(ByVal value As Boolean)
			Me.Log.DebugFormat("Setting ForceHideVideoArea: {0}", value)
			_window.ForceHideVideoArea = value
		End Set
	End Property

	''' <summary>
	''' Brightness, Contrast, Gamma and Saturation all read 0 and ignore writes unless the state is
	''' Playing, Buffering or Paused.
	''' </summary>
	Public Property Brightness() As Integer Implements IPlayerCore.Brightness
		Get
			If IsVideoPresent Then
				Return _playerCore.Brightness
			Else
				Return 0
			End If
		End Get
		Set(ByVal value As Integer)
			If IsVideoPresent Then
				_playerCore.Brightness = value
			End If
		End Set
	End Property

	Public Property Contrast() As Integer Implements IPlayerCore.Contrast
		Get
			If IsVideoPresent Then
				Return _playerCore.Contrast
			Else
				Return 0
			End If
		End Get
		Set(ByVal value As Integer)
			If IsVideoPresent Then
				_playerCore.Contrast = value
			End If
		End Set
	End Property

	Public Property Gamma() As Integer Implements IPlayerCore.Gamma
		Get
			If IsVideoPresent Then
				Return _playerCore.Gamma
			Else
				Return 0
			End If
		End Get
		Set(ByVal value As Integer)
			If IsVideoPresent Then
				_playerCore.Gamma = value
			End If
		End Set
	End Property

	Public Property Saturation() As Integer Implements IPlayerCore.Saturation
		Get
			If IsVideoPresent Then
				Return _playerCore.Saturation
			Else
				Return 0
			End If
		End Get
		Set(ByVal value As Integer)
			If IsVideoPresent Then
				_playerCore.Saturation = value
			End If
		End Set
	End Property

	''' <summary>
	''' Re-layout runs only when the value actually changes, using exact Double equality.
	''' </summary>
	Public Property AspectRatio As Double Implements IPlayerCore.AspectRatio
		Get
			Return _aspectRatio
		End Get
		Set(ByVal value As Double)
			If (_aspectRatio = value) Then
				Return
			End If

			_aspectRatio = value
			LayoutVideoPlayArea()
		End Set
	End Property

	Public ReadOnly Property AdvancedSettings As IComDispatchWrapper Implements IPlayerCore.AdvancedSettings
		Get
			' The lambda reads _playerCore when the wrapper invokes it, not when the wrapper is
			' created.
			Return New MPlayerAdvancedSettingsWrapper(Function() DirectCast(_playerCore.AdvancedSettings, IMPlayerAdvancedSettings))
		End Get
	End Property

	Public Sub RestartProcess() Implements IPlayerCore.RestartProcess
		If _playerCore Is Nothing Then
			Return
		End If

		_playerCore.Restart()
	End Sub

	''' <summary>
	''' Throws at once on an empty url; otherwise it returns the observable immediately. A pool
	''' thread then sends either the display name or the error, and disposes the observable in both
	''' cases.
	''' </summary>
	Public Function GetDisplayNameForUrlAsync(ByVal url As String) As IObservable(Of String) Implements IPlayerCore.GetDisplayNameForUrlAsync
		If String.IsNullOrEmpty(url) Then
			Throw New ArgumentException("url is nothing or empty.", "url")
		End If

		Dim observable As New SynchonizedGenericObservable(Of String)

		Threading.ThreadPool.QueueUserWorkItem(
			Sub()
				Try
					Dim item As IPlayListItem = _controller.CreatePlayListItem(url)
					observable.SendNext(item.DisplayName)
				Catch ex As Exception
					Me.Log.WarnFormat("Unable to get display name for url {0}: {1}", url, ex.ToString())
					observable.SendError(ex)
				End Try

				observable.Dispose()
			End Sub)
		Return observable
	End Function

	''' <summary>
	''' Only pauses from Playing; every other state leaves the player untouched.
	''' </summary>
	Public Sub Pause() Implements IPlayerCore.Pause
		If State <> PlayerState.Playing Then
			Return
		End If

		_playerCore.Pause()
	End Sub

	''' <summary>
	''' Screenshots are taken only in Playing, Buffering or Paused; otherwise the call returns
	''' without producing a file.
	''' </summary>
	Public Sub TakeScreenshot(outputFileName As String) Implements IPlayerCore.TakeScreenshot
		If Not IsVideoPresent Then
			Return
		End If

		_playerCore.TakeScreenShot(outputFileName)
	End Sub

	Public Property RotateFlipMode As RotateFlipMode Implements IPlayerCore.RotateFlipMode
		Get
			Return _playerCore.RotateFlipMode
		End Get
		Set(value As RotateFlipMode)
			_playerCore.RotateFlipMode = value
		End Set
	End Property

	Public ReadOnly Property VideoSize As Silverlight.InteropContracts.Structures.Size Implements IPlayerCore.VideoSize
		Get
			' Copies the player's width and height into the interop Size structure.
			Return New Silverlight.InteropContracts.Structures.Size(_playerCore.VideoSize.Width, _playerCore.VideoSize.Height)
		End Get
	End Property

	Public ReadOnly Property ClosingObservable As System.IObservable(Of Object) Implements IPlayerCore.ClosingObservable
		Get
			Return _closingObservable
		End Get
	End Property

	''' <summary>
	''' The trial time-limit event is passed straight to the event sink on the thread that raised
	''' it.
	''' </summary>
	Private Sub _controller_TrialModeTimeLimitExceeded(sender As Object, e As EventArgs) Handles _controller.TrialModeTimeLimitExceeded
		_eventSink.OnTrialModeTimeLimitExceeded()
	End Sub
	Public ReadOnly Property IsInTrialMode As Boolean Implements IPlayerCore.IsInTrialMode
		Get
			Return _controller.IsInTrialMode
		End Get
	End Property

End Class
