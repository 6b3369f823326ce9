' Acts as the view model for the player page. It attaches as a behavior, makes itself the
' element's DataContext, and registers as the player core's event sink, turning the core's
' callbacks for state, tracks, fonts, position and download progress into property-change
' notifications. User actions go the other way, from bound properties and public methods into
' IPlayerCore calls, mostly gated by IsVideoPresent. Setup is deferred to the dispatcher after
' attaching, and detaching undoes it. The play list drives auto-advance and the opening status,
' and receives the saved position when the host closes.
Imports System.ComponentModel.Composition
Imports System.ComponentModel
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Silverlight
Imports TalvoMex.I264Player.Silverlight.InteropContracts
Imports TalvoMex.I264Player.SilverlightGui.Interop
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host
Imports System.Windows.Interactivity
Imports System.Windows
Imports System.Windows.Browser
Imports System.Runtime.Serialization.Json
Imports System.IO
Imports System.Text
Imports TalvoMex.I264Player.SilverlightGui.PlayListServices

<Export()>
Partial Public Class PlayerCoreViewModelBehavior
    Inherits Behavior(Of FrameworkElement)
    Implements IPlayerCoreEventSink, INotifyPropertyChanged, IPageEvent


    ''' <summary>
    ''' The attached page element, set by Initialize. Page casts it to IPlayerPage, which OnAttached
    ''' requires, and its dispatcher queues the volume notifications.
    ''' </summary>
    Private _page As FrameworkElement
    Private _playerCore As IPlayerCore
    ''' <summary>
    ''' Holds the state reported by the core, starting at Unknown. Besides CurrentState it is handed
    ''' IsVideoPresent and IsPlaying, both computed from this state, along with OnPropertyChanged.
    ''' </summary>
    Private ReadOnly _currentState As New MultiplePropertyChangeNotifier(Of PlayerState)(
      PlayerState.Unknown,
      Function() CurrentState,
      AddressOf OnPropertyChanged,
      Function() IsVideoPresent, Function() IsPlaying)

    ''' <summary>
    ''' When True, the Position setter only stores the value and UpdatePlayStatus ignores positions
    ''' from the core. The UI can then hold a position without seeking or having it overwritten, and
    ''' push it later with SendStoredPositionToPlayerCore.
    ''' </summary>
    Private _suspendPlayerCorePositionUpdate As Boolean
    ''' <summary>
    ''' Number of upcoming UpdatePlayStatus position reports to discard.
    ''' SendStoredPositionToPlayerCore sets it to 10 after a seek so positions from before the seek
    ''' do not move Position back; each report lowers it by one.
    ''' </summary>
    Private _dropPositionPropertyCount As Integer

    Private ReadOnly _audioTracks As New ChangeNotifier(Of IList(Of TrackInfo))(Function() AudioTracks, AddressOf OnPropertyChanged)
    Private ReadOnly _subtitleTracks As New ChangeNotifier(Of IList(Of TrackInfo))(Function() SubtitleTracks, AddressOf OnPropertyChanged)

    ''' <summary>
    ''' Both start at -1, meaning no selection, and are reset to -1 whenever no video is present.
    ''' </summary>
    Private ReadOnly _internalSelectedAudioTrackIndex As New ChangeNotifier(Of Integer)(-1, Function() SelectedAudioTrackIndex, AddressOf OnPropertyChanged)
    Private ReadOnly _internalSelectedSubtitleTrackIndex As New ChangeNotifier(Of Integer)(-1, Function() SelectedSubtitleTrackIndex, AddressOf OnPropertyChanged)

    Private ReadOnly _subtitleSettings As New ChangeNotifier(Of ISubtitleSettings)(Function() SubtitleSettings, AddressOf OnPropertyChanged)
    Private ReadOnly _subtitleSettingsMetadata As New ChangeNotifier(Of ISubtitleSettingsMetadata)(Function() SubtitleSettingsMetadata, AddressOf OnPropertyChanged)

    Private ReadOnly _advancedSettings As New ChangeNotifier(Of MPlayerAdvancedSettings)(Function() AdvancedSettings, AddressOf OnPropertyChanged)

    Private ReadOnly _fontList As New ChangeNotifier(Of IEnumerable(Of String))(Function() FontList, AddressOf OnPropertyChanged)

    ''' <summary>
    ''' Set when playback goes from Opening to Playing and cleared by StopPlaying. Only an item that
    ''' really started, and was not stopped through StopPlaying, advances the play list on
    ''' Completed.
    ''' </summary>
    Private _autoPlayNextItem As Boolean

    ''' <summary>
    ''' WithEvents so that ItemOpening and ItemOpened are handled below to drive _openingMovie. It
    ''' is assigned in OnAttached's deferred action and cleared on detach.
    ''' </summary>
    Private WithEvents _playList As PlayListServices.PlayList

    ''' <summary>
    ''' True from the play list's ItemOpening until its ItemOpened. While set, StatusMessage shows
    ''' the opening text whatever the state.
    ''' </summary>
    Private _openingMovie As Boolean

    ''' <summary>
    ''' Undoes the hiding done in OnBeforeSwitchOut when the page comes back, then recomputes the
    ''' margin. Does nothing until Initialize has set the core.
    ''' </summary>
    Public Sub OnAfterSwitchIn() Implements IPageEvent.OnAfterSwitchIn
        If _playerCore Is Nothing Then
            Return
        End If

        _playerCore.ForceHideVideoArea = False

        UpdateVideoAreaMargin()
    End Sub

    Public Sub OnAfterSwitchOut() Implements IPageEvent.OnAfterSwitchOut
        'nothing
    End Sub

    Public Sub OnBeforeSwitchIn() Implements IPageEvent.OnBeforeSwitchIn
        'nothing
    End Sub

    ''' <summary>
    ''' Hides the video area as the page leaves. Does nothing if the core was never set.
    ''' </summary>
    Public Sub OnBeforeSwitchOut() Implements IPageEvent.OnBeforeSwitchOut
        If _playerCore Is Nothing Then
            Return
        End If
        _playerCore.ForceHideVideoArea = True

        ' Opening and Buffering are stopped outright. Playing and Paused are only paused, which
        ' keeps the position for when the page comes back.
        If CurrentState = PlayerState.Opening OrElse CurrentState = PlayerState.Buffering Then
            StopPlaying()
        ElseIf CurrentState = PlayerState.Playing OrElse CurrentState = PlayerState.Paused Then
            _playerCore.Pause()
        End If

    End Sub

    ''' <summary>
    ''' Stores in the play list whether a video is loaded and, if so, the current position; 0
    ''' otherwise. It runs from the core's ClosingObservable subscription.
    ''' </summary>
    Private Sub OnApplicationExit(ByVal sender As Object, ByVal e As Object)
        PlayListServices.PlayList.Instance.SavePlayingState(IsVideoPresent, If(IsVideoPresent, Position, 0))
    End Sub

    ''' <summary>
    ''' Skips all wiring in design mode. The rest runs through Dispatcher.BeginInvoke, so the core,
    ''' DataContext and play list are set only after OnAttached returns. Until then _playerCore is
    ''' Nothing, which is why the page-switch handlers check for it.
    ''' </summary>
    Protected Overrides Sub OnAttached()

        MyBase.OnAttached()

        If Utils.IsDesignMode Then
            Return
        End If
        If Not TypeOf AssociatedObject Is IPlayerPage Then
            Throw New InvalidOperationException("AssociatedObject must implement IPlayerPage.")
        End If
        Dim action As System.Action =
            Sub()
                Initialize(AssociatedObject, ServiceManager.GetService(Of IPlayerCore)())

                AssociatedObject.DataContext = Me

                _playList = PlayListServices.PlayList.Instance

                'アプリケーションの終了通知
                _windowClosingHandlerToken = _playerCore.ClosingObservable.Subscribe(
                    Sub()
                        OnApplicationExit(Nothing, EventArgs.Empty)
                    End Sub)
            End Sub

        Dispatcher.BeginInvoke(action)

    End Sub

    ''' <summary>
    ''' Reverses OnAttached. Clearing the sink stops core callbacks into this object, and setting
    ''' SubtitleSettings to Nothing also clears SubtitleSettingsMetadata through that setter.
    ''' </summary>
    Protected Overrides Sub OnDetaching()
        AssociatedObject.DataContext = Nothing ' Required to not leak our ViewModel

        If _playerCore IsNot Nothing Then
            _playerCore.SetEventSink(Nothing)
        End If
        _playerCore = Nothing
        _playList = Nothing

        SubtitleSettings = Nothing
        AdvancedSettings = Nothing

        ' Disposed once and set to Nothing, so a second detach skips it.
        If _windowClosingHandlerToken IsNot Nothing Then
            _windowClosingHandlerToken.Dispose()
            _windowClosingHandlerToken = Nothing
        End If

        MyBase.OnDetaching()
    End Sub

    Public Sub RestartPlayerCore()
        If _playerCore IsNot Nothing Then
            _playerCore.RestartProcess()
        End If
    End Sub

    ''' <summary>
    ''' Counts constructions across the process; EnsureInstanceCount reports every one after the
    ''' first.
    ''' </summary>
    Private Shared _instanceCount As Integer = 0

    ''' <summary>
    ''' Set once in Initialize from the core's advanced settings and cleared on detach.
    ''' </summary>
    Public Property AdvancedSettings As MPlayerAdvancedSettings
        Get
            Return _advancedSettings
        End Get
        Set(value As MPlayerAdvancedSettings)
            _advancedSettings.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Public so callers can lengthen or cancel the drop window that UpdatePlayStatus consumes.
    ''' </summary>
    Public Property DropPositionPropertyCount As Integer
        Get
            Return _dropPositionPropertyCount
        End Get
        Set(value As Integer)
            _dropPositionPropertyCount = value
        End Set
    End Property

    ''' <summary>
    ''' Refreshed from the core each time playback moves from Opening to Playing; StatusMessage adds
    ''' the trial tag while it is set.
    ''' </summary>
    Public Property IsInTrialMode As Boolean
        Get
            Return _isInTrialMode
        End Get
        Private Set(value As Boolean)
            _isInTrialMode.Value = value
        End Set
    End Property

    Public Property SuspendPlayerCorePositionUpdate As Boolean
        Get
            Return _suspendPlayerCorePositionUpdate
        End Get
        Set(value As Boolean)
            _suspendPlayerCorePositionUpdate = value
        End Set
    End Property

    ''' <summary>
    ''' Lets a binding path name the view model itself.
    ''' </summary>
    Public ReadOnly Property ViewModel As PlayerCoreViewModelBehavior
        Get
            Return Me
        End Get
    End Property

    Public Property FontList As IEnumerable(Of String)
        Get
            Return _fontList.Value
        End Get
        Private Set(value As IEnumerable(Of String))
            _fontList.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Normally set together with SubtitleSettings by that property's setter.
    ''' </summary>
    Public Property SubtitleSettingsMetadata As ISubtitleSettingsMetadata
        Get
            Return _subtitleSettingsMetadata.Value
        End Get
        Set(value As ISubtitleSettingsMetadata)
            _subtitleSettingsMetadata.Value = value
        End Set
    End Property

    ''' <summary>
    ''' The metadata is assigned before the settings, so it already matches when the
    ''' SubtitleSettings notification fires. Nothing clears both.
    ''' </summary>
    Public Property SubtitleSettings As ISubtitleSettings
        Get
            Return _subtitleSettings.Value
        End Get
        Set(value As ISubtitleSettings)
            SubtitleSettingsMetadata = If(value Is Nothing, Nothing, value.MetaData)
            _subtitleSettings.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Passes straight through to the core and raises no notification on set. OnStateChanged
    ''' announces AspectRatio when a video starts playing.
    ''' </summary>
    Public Property AspectRatio As Double
        Get
            Return _playerCore.AspectRatio
        End Get
        Set(value As Double)
            _playerCore.AspectRatio = value
        End Set
    End Property

    ''' <summary>
    ''' Called once from OnAttached's deferred action with the core from the service manager. The
    ''' sink is registered before the settings are read, so core callbacks may arrive during the
    ''' rest of setup. The font list is requested asynchronously and comes back through
    ''' OnGotFontList. Any exception is asserted in debug builds, sent to the error reporter with
    ''' its text, and rethrown.
    ''' </summary>
    Private Sub Initialize(ByVal pageElement As FrameworkElement, ByVal playerCore As IPlayerCore)
        Try
            If pageElement Is Nothing Then
                Throw New ArgumentNullException("page", "page is nothing.")
            End If
            _page = pageElement
            _playerCore = playerCore
            _currentState.Value = PlayerState.Unknown
            playerCore.SetEventSink(Me)

            SubtitleSettings = _playerCore.SubtitleSettings
            ' Wraps the core's advanced settings, viewed as IMPlayerAdvancedSettings, in the
            ' object bound by the page.
            AdvancedSettings = New MPlayerAdvancedSettings(_playerCore.AdvancedSettings.As(Of IMPlayerAdvancedSettings)())
            playerCore.GetFontListAsync()

            ' Initial margin of 50 on each side. Later page switch-ins go through
            ' UpdateVideoAreaMargin instead.
            playerCore.SetVideoAreaMargin(50, 50, 50, 50)

        Catch ex As Exception
            Debug.Assert(False, ex.ToString)
            ServiceManager.GetService(Of IErrorReporter)().ReportError("Exception in PlayerCoreViewModelBehavior.Initialize(): " + ex.ToString())
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Filled by MEF; recomposition lets providers arrive after composition. AdjustWindowSize uses
    ''' only the first one.
    ''' </summary>
    <ImportMany(AllowRecomposition:=True)>
    Public Property VideoRegions As IEnumerable(Of IVideoRegionProvider)


    ''' <summary>
    ''' Resizes the host window so the video region fits the video: the space around the region
    ''' (root size minus region size) is added to the video size. Skipped in full screen, with no
    ''' provider, or when the first provider is not the main region. Example: a 1280x720 video, root
    ''' 1400x900 and region 1280x720 give 1400x900. Videos 720 wide or less use 690x400 instead, so
    ''' the same root and region give 810x580.
    ''' </summary>
    Private Sub AdjustWindowSize()
        If FullScreenService.Instance.IsActive Then
            Return
        End If
        Dim videoRegionProvider As IVideoRegionProvider

        videoRegionProvider = VideoRegions.FirstOrDefault()

        If videoRegionProvider Is Nothing Then
            Return
        End If

        If Not videoRegionProvider.IsMainVideoRegion Then
            Return
        End If

        Dim maxWindowSize = _playerCore.VideoSize
        If maxWindowSize.Width <= 720 Then
            maxWindowSize.Width = 690
            maxWindowSize.Height = 400
        End If
        Dim topWindowSize = Application.Current.RootVisual.RenderSize
        maxWindowSize.Width += CInt(topWindowSize.Width - videoRegionProvider.VideoRegion.ActualWidth)
        maxWindowSize.Height += CInt(topWindowSize.Height - videoRegionProvider.VideoRegion.ActualHeight)

        Interop.ServiceManager.GetService(Of IApplicationWindow)().SetWindowSize(maxWindowSize.Width, maxWindowSize.Height)
    End Sub

    ''' <summary>
    ''' Main state callback from the core, exposed to script. The new state is stored first so
    ''' IsVideoPresent and IsPlaying below see it. On Opening to Playing, auto-advance is armed, the
    ''' video adjustments and aspect ratio are re-announced, and the window is resized after two
    ''' dispatcher passes: the first updates layout, the second measures the laid-out region. Every
    ''' entry into Playing refreshes duration, position and volume.
    ''' </summary>
    <ScriptableMember()>
    Public Sub OnStateChanged(ByVal oldValue As PlayerState, ByVal newValue As PlayerState) Implements IPlayerCoreEventSink.OnStateChanged
        Dim prevState = CurrentState
        _currentState.Value = newValue

        If newValue = PlayerState.Playing Then
            If oldValue = PlayerState.Opening Then
                _autoPlayNextItem = True

                OnVideoAdjustmentUpdated()
                OnPropertyChanged("AspectRatio")

                Dispatcher.BeginInvoke(Sub()
                                           _page.UpdateLayout()
                                           Dispatcher.BeginInvoke(AddressOf AdjustWindowSize)
                                       End Sub)

                IsInTrialMode = _playerCore.IsInTrialMode
            End If
            OnTotalDurationChanged()
            OnPositonChanged()
            OnVolumeChanged()
        ElseIf newValue = PlayerState.Buffering Then
            OnVolumeChanged()
        ElseIf newValue = PlayerState.Completed Then
            ' Advances only if the item went from Opening to Playing and StopPlaying has not run
            ' since.
            If _autoPlayNextItem Then
                PlayListServices.PlayList.Instance.PlayNext()
            End If
        ElseIf newValue = PlayerState.Stopping Then
            _isDownloadCompleted = False
            _downloadSpeed = Nothing
        End If

        ' Any state outside Playing, Seeking, Paused and Buffering drops the track lists and
        ' selections, so tracks from one item are not offered for the next.
        If Not IsVideoPresent Then
            _isDownloadCompleted = False
            InternalSelectedAudioTrackIndex = -1
            InternalSelectedSubtitleTrackIndex = -1
            AudioTracks = Nothing
            SubtitleTracks = Nothing
        End If
        Debug.WriteLine("StateChanged: {0} -> {1}", oldValue, newValue)

        OnStatusMessageChanged()

        RaiseEvent StateChanged(Me, New PlayerCoreStateChangedEventArgs(oldValue, newValue))
    End Sub

    Public Event StateChanged As EventHandler(Of PlayerCoreStateChangedEventArgs)


    Public ReadOnly Property IsPlaying As Boolean
        Get
            Return CurrentState = PlayerState.Playing
        End Get
    End Property

    Public Event GotTrackInfo As EventHandler

    Private Property InternalSelectedAudioTrackIndex As Integer
        Get
            Return _internalSelectedAudioTrackIndex.Value
        End Get
        Set(value As Integer)
            _internalSelectedAudioTrackIndex.Value = value
        End Set
    End Property

    Private Property InternalSelectedSubtitleTrackIndex As Integer
        Get
            Return _internalSelectedSubtitleTrackIndex.Value
        End Get
        Set(value As Integer)
            _internalSelectedSubtitleTrackIndex.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Negative values and changes while no video is loaded are ignored. The value indexes
    ''' AudioTracks, and that entry's TrackId is what the core receives.
    ''' </summary>
    Public Property SelectedAudioTrackIndex As Integer
        Get
            Return InternalSelectedAudioTrackIndex
        End Get
        Set(ByVal value As Integer)
            If value < 0 Then
                Return
            End If
            If Not IsVideoPresent Then
                Return
            End If

            _playerCore.CurrentAudioTrackId = AudioTracks(value).TrackId
            InternalSelectedAudioTrackIndex = value
        End Set
    End Property

    ''' <summary>
    ''' Index 0 is the no-subtitle entry that OnTrackInfoUpdated inserts with TrackId -1, so
    ''' choosing it sends -1 to the core.
    ''' </summary>
    Public Property SelectedSubtitleTrackIndex As Integer
        Get
            Return InternalSelectedSubtitleTrackIndex
        End Get
        Set(ByVal value As Integer)
            If value < 0 Then
                Return
            End If
            If Not IsVideoPresent Then
                Return
            End If
            _playerCore.CurrentSubtitleTrackId = SubtitleTracks(value).TrackId
            InternalSelectedSubtitleTrackIndex = value
        End Set
    End Property

    Public Property SubtitleTracks As IList(Of TrackInfo)
        Get
            Return _subtitleTracks.Value
        End Get
        Private Set(ByVal value As IList(Of TrackInfo))
            _subtitleTracks.Value = value
        End Set
    End Property

    Public Property AudioTracks As IList(Of TrackInfo)
        Get
            Return _audioTracks.Value
        End Get
        Private Set(ByVal value As IList(Of TrackInfo))
            _audioTracks.Value = value
        End Set
    End Property


    Public ReadOnly Property CurrentState As PlayerState
        Get
            Return _currentState
        End Get
    End Property

    Public ReadOnly Property Page As IPlayerPage
        Get
            Return CType(_page, IPlayerPage)
        End Get
    End Property

    ''' <summary>
    ''' Pushes _position to the core as a seek. The state is set to Seeking locally before the core
    ''' reports anything, which keeps IsVideoPresent true and shows the buffering status. The next
    ''' 10 position reports are then dropped so the old position does not flash back.
    ''' </summary>
    Public Sub SendStoredPositionToPlayerCore()
        If IsVideoPresent Then
            _currentState.Value = PlayerState.Seeking
            DropPositionPropertyCount = 10
            _playerCore.Position = _position
        End If
    End Sub

    Private _position As Double

    ''' <summary>
    ''' The setter always stores the value but seeks only when updates are not suspended. The core's
    ''' periodic reports write _position directly, so they never seek.
    ''' </summary>
    Public Property Position As Double
        Get
            Return _position
        End Get
        Set(ByVal value As Double)
            _position = value
            If _suspendPlayerCorePositionUpdate Then
                Return
            End If
            SendStoredPositionToPlayerCore()
        End Set
    End Property

    Public Property Volume As Double
        Get
            Return _playerCore.Volume
        End Get
        Set(ByVal value As Double)
            _playerCore.Volume = value
        End Set
    End Property

    ''' <summary>
    ''' A set while no video is loaded is ignored. Volume and IsMuted are announced later through
    ''' the page dispatcher, after this setter returns.
    ''' </summary>
    Public Property IsMuted As Boolean
        Get
            Return _playerCore.IsMuted
        End Get
        Set(ByVal value As Boolean)
            If Not IsVideoPresent Then
                Exit Property
            End If
            _playerCore.IsMuted = value
            _page.Dispatcher.BeginInvoke(AddressOf OnVolumeChanged)
        End Set
    End Property

    Public Sub ToggleMute()
        If Not IsVideoPresent Then
            Return
        End If
        _playerCore.ToggleMute()
        _page.Dispatcher.BeginInvoke(AddressOf OnVolumeChanged)
    End Sub

    ''' <summary>
    ''' Opening, Stopping, Completed and Unknown count as no video; most commands and the video
    ''' adjustment properties check this.
    ''' </summary>
    Public ReadOnly Property IsVideoPresent As Boolean
        Get
            Return _currentState = PlayerState.Playing OrElse _
               _currentState = PlayerState.Seeking OrElse _
               _currentState = PlayerState.Paused OrElse _
               _currentState = PlayerState.Buffering
        End Get
    End Property


    ''' <summary>
    ''' Cached duration. OnTotalDurationChanged clears it on every entry into Playing, and the next
    ''' read fetches it again.
    ''' </summary>
    Private _totalDuration As Nullable(Of Double)

    ''' <summary>
    ''' Fetched from the core only while video is present; until then 1 is returned.
    ''' </summary>
    Public ReadOnly Property TotalDuration As Double
        Get
            If Not _totalDuration.HasValue AndAlso IsVideoPresent Then
                _totalDuration = _playerCore.TotalDuration
            End If
            Return If(_totalDuration, 1)
        End Get
    End Property

    ''' <summary>
    ''' Last download speed from UpdatePlayStatus. SpeedMessage shows it integer-divided by 1024, so
    ''' 250000 shows as 244.
    ''' </summary>
    Private _downloadSpeed As Integer
    Private _isDownloadCompleted As Boolean
    ''' <summary>
    ''' Fraction shown with P0, so 0.35 appears as 35%.
    ''' </summary>
    Private _bufferProgress As Double
    Private ReadOnly _isInTrialMode As New ChangeNotifier(Of Boolean)(Function() IsInTrialMode, AddressOf OnPropertyChanged)

    ''' <summary>
    ''' While opening, always the opening text. Playing and Paused show position and duration after
    ''' the trial tag; the position is rounded by CInt and the duration by Math.Round. Example: 75.6
    ''' of 3600 seconds gives 00:01:16 / 01:00:00. A duration of 1000 hours or more drops the total.
    ''' </summary>
    Public ReadOnly Property StatusMessage As String
        Get
            If _openingMovie Then
                Return My.Resources.Strings.Player_StatusMessage_Opening
            End If
            Select Case CurrentState
                Case PlayerState.Playing, PlayerState.Paused
                    Const HoursToDisplayDays As Double = 1000

                    Dim positionSpan = TimeSpan.FromSeconds(CInt(Me.Position))
                    Dim durationSpan = TimeSpan.FromSeconds(Math.Round(Me.TotalDuration))
                    Dim format As String = If(durationSpan.TotalHours < HoursToDisplayDays, "{2} {0} / {1}", "{2} {0}")
                    Return String.Format(format, positionSpan.ToString(), durationSpan.ToString(), If(IsInTrialMode, My.Resources.Strings.Tag_TrialMode, ""))

                ' Transitional states show the buffering text with _bufferProgress.
                Case PlayerState.Buffering, PlayerState.Opening,
                     PlayerState.Seeking, PlayerState.Stopping
                    Return String.Format("{0}({1:P0})", My.Resources.Strings.String_Buffering, _bufferProgress)
                Case PlayerState.Completed
                    Return My.Resources.Strings.String_Stopped
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Empty once completed. Otherwise it shows the speed until the download is reported finished,
    ''' then the completed message. Formatting errors are logged and give an empty string.
    ''' </summary>
    Public ReadOnly Property SpeedMessage As String
        Get
            Try
                If CurrentState = PlayerState.Completed Then
                    Return ""
                Else
                    If Not _isDownloadCompleted Then
                        Return String.Format(My.Resources.Strings.String_SpeedDisplay, _downloadSpeed \ 1024)
                    Else
                        Return My.Resources.Strings.String_DownloadingCompletedMessage
                    End If
                End If
            Catch ex As Exception
                Debug.WriteLine(ex.ToString)
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Receives both track lists as JSON arrays of TrackInfo, read with one serializer over one
    ''' reused stream: write, flush, rewind, read. Each selection is set to -1 before its list is
    ''' replaced, so a binding never pairs an old index with a new list. The audio track id is used
    ''' directly as the index. The subtitle id is shifted by one for the inserted no-subtitle entry,
    ''' so id -1 maps to 0 and id 0 maps to 1.
    ''' </summary>
    <ScriptableMember()>
    Public Sub OnTrackInfoUpdated(ByVal audioTracksJson As String, ByVal subtitleTracksJson As String,
              ByVal currentAudioTrackId As Integer, ByVal currentSubtitleTrackId As Integer) _
                Implements IPlayerCoreEventSink.OnTrackInfoUpdated
        Dim ser = New DataContractJsonSerializer(GetType(TrackInfo()))
        Using ms As New MemoryStream()
            Using sw As New StreamWriter(ms, Encoding.UTF8)
                sw.WriteLine(audioTracksJson)
                sw.Flush()
                ms.Seek(0, SeekOrigin.Begin)
                InternalSelectedAudioTrackIndex = -1
                AudioTracks = CType(ser.ReadObject(ms), IList(Of TrackInfo))
                InternalSelectedAudioTrackIndex = currentAudioTrackId

                ' Truncates the stream so the second read sees none of the first JSON.
                ms.SetLength(0)
                sw.WriteLine(subtitleTracksJson)
                sw.Flush()
                ms.Seek(0, SeekOrigin.Begin)

                Dim tracks = CType(ser.ReadObject(ms), IList(Of TrackInfo)).ToList()

                tracks.Insert(0, New TrackInfo(-1, TrackType.Subtitle, My.Resources.Strings.String_NoSubtitle, ""))

                InternalSelectedSubtitleTrackIndex = -1
                SubtitleTracks = tracks
                InternalSelectedSubtitleTrackIndex = currentSubtitleTrackId + 1
            End Using
        End Using

        RaiseEvent GotTrackInfo(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Resets the settings object in place. The reference does not change, so the notifier is told
    ''' explicitly, letting bindings refresh before the defaults are applied.
    ''' </summary>
    Public Sub ResetSubtitleSettingsToDefault()
        If SubtitleSettings IsNot Nothing Then
            SubtitleSettings.ResetToDefault()
            _subtitleSettings.OnChanged(SubtitleSettings)
            SubtitleSettings.ApplySettings()
        End If
    End Sub

    ''' <summary>
    ''' Clearing _autoPlayNextItem first means a later Completed does not advance the play list.
    ''' </summary>
    Public Sub StopPlaying()
        _autoPlayNextItem = False
        _playerCore.Stop()
    End Sub

    ''' <summary>
    ''' Font names arrive as one string joined by three pipe characters, and empty entries are
    ''' dropped. A missing or empty string throws.
    ''' </summary>
    <ScriptableMember()>
    Public Sub OnGotFontList(ByVal fontListText As String) Implements IPlayerCoreEventSink.OnGotFontList
        If String.IsNullOrEmpty(fontListText) Then
            Throw New ArgumentException("fontList is nothing or empty.", "fontList")
        End If
        Me.FontList = fontListText.Split(New String() {"|||"}, StringSplitOptions.RemoveEmptyEntries)
    End Sub

    Public Sub TogglePlayPause()
        If _playerCore IsNot Nothing Then
            _playerCore.TogglePlayPause()
        End If
    End Sub

    Public Sub ApplySubtitleSettings()
        If SubtitleSettings IsNot Nothing Then
            SubtitleSettings.ApplySettings()
        End If
    End Sub

    Public Sub TakeScreenshot(ByVal outputFileName As String)
        If IsVideoPresent Then
            _playerCore.TakeScreenshot(outputFileName)
        End If
    End Sub

    ''' <summary>
    ''' Writes zero to each adjustment, which is applied only while video is present. All four are
    ''' then re-announced so bindings read the core's values again.
    ''' </summary>
    Public Sub ResetVideoAdjustmentsToDefault()
        Brightness = 0
        Contrast = 0
        Gamma = 0
        Saturation = 0
        OnVideoAdjustmentUpdated()
    End Sub

    Private Sub OnVideoAdjustmentUpdated()
        OnPropertyChanged("Brightness")
        OnPropertyChanged("Contrast")
        OnPropertyChanged("Gamma")
        OnPropertyChanged("Saturation")
    End Sub

    ''' <summary>
    ''' Returns Nothing, which is 0 for Integer, when no video is loaded. The setter is likewise
    ''' ignored then; the three properties below follow the same rule.
    ''' </summary>
    Public Property Brightness() As Integer
        Get
            If IsVideoPresent Then
                Return _playerCore.Brightness
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Integer)
            If IsVideoPresent Then
                _playerCore.Brightness = value
            End If
        End Set
    End Property

    Public Property Contrast() As Integer
        Get
            If IsVideoPresent Then
                Return _playerCore.Contrast
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Integer)
            If IsVideoPresent Then
                _playerCore.Contrast = value
            End If
        End Set
    End Property

    Public Property Gamma() As Integer
        Get
            If IsVideoPresent Then
                Return _playerCore.Gamma
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Integer)
            If IsVideoPresent Then
                _playerCore.Gamma = value
            End If
        End Set
    End Property

    Public Property Saturation() As Integer
        Get
            If IsVideoPresent Then
                Return _playerCore.Saturation
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Integer)
            If IsVideoPresent Then
                _playerCore.Saturation = value
            End If
        End Set
    End Property

    Public Property RotateFlipMode As RotateFlipMode
        Get
            Return _playerCore.RotateFlipMode
        End Get
        Set(value As RotateFlipMode)
            _playerCore.RotateFlipMode = value
        End Set
    End Property

    ''' <summary>
    ''' ItemOpened ends the opening phase. The status text refreshes on the next state or progress
    ''' callback.
    ''' </summary>
    Private Sub _playList_KeyDownloaded(sender As Object, e As EventArgs) Handles _playList.ItemOpened
        _openingMovie = False
    End Sub

    ''' <summary>
    ''' ItemOpening starts the opening phase and refreshes the status at once to show the opening
    ''' text.
    ''' </summary>
    Private Sub _playList_DownloadingKey(sender As Object, e As EventArgs) Handles _playList.ItemOpening
        _openingMovie = True
        OnStatusMessageChanged()
    End Sub

    ''' <summary>
    ''' Core callbacks re-raised as events for the view.
    ''' </summary>
    <ScriptableMember()>
    Public Sub OnFullScreenVideoAreaMouseMove() Implements IPlayerCoreEventSink.OnFullScreenVideoAreaMouseMove
        RaiseEvent FullScreenVideoAreaMouseMove(Me, EventArgs.Empty)
    End Sub

    <ScriptableMember()>
    Public Sub OnVideoAreaDoubleClick() Implements IPlayerCoreEventSink.OnVideoAreaDoubleClick
        RaiseEvent VideoAreaDoubleClick(Me, EventArgs.Empty)
    End Sub
    Public Event VideoAreaDoubleClick As EventHandler

    Public Event FullScreenVideoAreaMouseMove As EventHandler

    Private _windowClosingHandlerToken As IDisposable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Clears the cache so the next TotalDuration read asks the core again.
    ''' </summary>
    Private Sub OnTotalDurationChanged()
        _totalDuration = Nothing

        OnPropertyChanged("TotalDuration")
    End Sub

    Private Sub OnStatusMessageChanged()
        OnPropertyChanged("StatusMessage")
        OnPropertyChanged("SpeedMessage")
    End Sub

    Private Sub OnVolumeChanged()
        OnPropertyChanged("Volume")
        OnPropertyChanged("IsMuted")
    End Sub

    Private Sub OnPositonChanged()
        OnPropertyChanged("Position")
    End Sub

    ''' <summary>
    ''' Reports every construction after the first, with a stack trace. Throwing and catching is how
    ''' the trace is captured; construction continues afterwards.
    ''' </summary>
    Private Shared Sub EnsureInstanceCount()
        _instanceCount += 1
        If _instanceCount > 1 Then
            Try
                Throw New Exception()
            Catch ex As Exception
                ServiceManager.GetService(Of IErrorReporter)().ReportError("More than 1 instances are created: " + ex.StackTrace)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Outside design mode, counts the instance and clears the core's sink on application exit, so
    ''' the core holds no reference to this object during shutdown.
    ''' </summary>
    Public Sub New()

        If Utils.IsDesignMode Then
            Return
        End If
        EnsureInstanceCount()

        AddHandler Application.Current.Exit,
            Sub()
                If _playerCore IsNot Nothing Then
                    _playerCore.SetEventSink(Nothing)
                End If
            End Sub

    End Sub

#Region "Update Frequent Data"

    ''' <summary>
    ''' Frequent callback that stores the progress and re-announces both status texts.
    ''' </summary>
    <ScriptableMember()>
    Public Sub UpdateBufferProgress(ByVal progress As Double) Implements IPlayerCoreEventSink.UpdateBufferProgress
        _bufferProgress = progress
        OnStatusMessageChanged()
    End Sub

    ''' <summary>
    ''' Periodic callback. With updates suspended the position is ignored and the drop counter is
    ''' left alone. Otherwise, while the counter is positive, one report is discarded per call.
    ''' Download fields are always stored. Example: after a seek sets the counter to 10, reports 1
    ''' to 10 are dropped and the 11th updates Position.
    ''' </summary>
    <ScriptableMember()>
    Public Sub UpdatePlayStatus(ByVal newPosition As Double, ByVal downloadSpeed As Integer, ByVal downloadCompleted As Boolean) Implements IPlayerCoreEventSink.UpdatePlayStatus
        If Not SuspendPlayerCorePositionUpdate Then
            If DropPositionPropertyCount > 0 Then
                DropPositionPropertyCount -= 1
            Else
                _position = newPosition
                OnPositonChanged()
            End If
        End If
        _downloadSpeed = downloadSpeed
        _isDownloadCompleted = downloadCompleted
        OnStatusMessageChanged()
    End Sub

#End Region

    ''' <summary>
    ''' Stops playback, which also disarms auto-advance, then shows an OK/Cancel box. OK opens the
    ''' trial-mode instruction URL through the host; Cancel only closes it.
    ''' </summary>
    <ScriptableMember()>
    Public Sub OnTrialModeTimeLimitExceeded() _
                Implements IPlayerCoreEventSink.OnTrialModeTimeLimitExceeded
        StopPlaying()

        Dim trialMessageBox As New MessageBox()

        trialMessageBox.Message = My.Resources.Strings.Message_TrialModeTimeLimitExceeded
        trialMessageBox.VisibleButtons = MessageBoxButtons.OK Or MessageBoxButtons.Cancel
        Dim handler As EventHandler =
            Sub(sender, e)
                If trialMessageBox.MessageBoxResult = MessageBoxButtons.OK Then
                    ServiceManager.GetService(Of IMiscServices)().LaunchFileOrUrl(My.Resources.Urls.TrialModeInstructionUrl)
                End If
            End Sub


        AddHandler trialMessageBox.Closed, handler
        trialMessageBox.Show()
    End Sub

End Class
