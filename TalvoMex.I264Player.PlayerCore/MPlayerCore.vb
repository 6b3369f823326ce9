' Drives an external mplayer engine process for playback. It opens a media URL by creating an
' MplayerProcess, sends it text commands, and reads back answers, ID entries and status lines to
' keep a player state machine and the stored volume, mute and subtitle settings in step. Status
' lines carry the position and the cache fill percentage. When the cache runs low during playback,
' the engine is paused and the state moves to Buffering; cache_fill answers are then requested
' again after a timeout until the fill passes the threshold, and playback resumes or the paused
' state is restored. Seeks are coalesced under a lock, and a newer target is picked up when the
' engine reports that its seek completed. All state changes go through SetState, which checks a
' transition table and uses a compare-and-swap so concurrent callers retry instead of overwriting
' each other.
Imports System.ComponentModel
Imports System.Threading
Imports System.Text.RegularExpressions
Imports log4net
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Configuration
Imports TalvoMex.I264Player.Common.Diagnostics
Imports TalvoMex.I264Player.Common.Interfaces
Imports TalvoMex.I264Player.Common.Interfaces.Components

Public Partial Class MPlayerCore
    Inherits PlayerComponentBase
    Implements IPlayerCore

    'Thread-safed
    Private _frameStepping As Boolean

    'Unsafe
    Private _minCacheFill As Integer

    ''' <summary>
    ''' Set by DoSeek so that the first refill after a seek must pass a raised threshold, twice
    ''' CacheMinPercentage capped at 40. AnsHandler_CacheFill clears it once that threshold is
    ''' passed.
    ''' </summary>
    Private _temporarilyIncreaseMinCacheFill As Boolean

    ''' <summary>
    ''' Replaced on every ConfigurationUpdated. Volume, mute and subtitle settings are read from it
    ''' and written back to it, so they outlive each engine and are replayed to the next one.
    ''' </summary>
    Private _config As MPlayerConfiguration
    ''' <summary>
    ''' Mirrors _config.SubtitleSettings so that its PropertyChanged reaches
    ''' _subtitleSettings_PropertyChanged.
    ''' </summary>
    Private WithEvents _subtitleSettings As SubtitleSettings

    ''' <summary>
    ''' Grace period after the host's FetcherBufferFull during which status lines cannot start
    ''' buffering.
    ''' </summary>
    Public Shared ReadOnly TIMESPAN_1_SEC As TimeSpan = TimeSpan.FromSeconds(1)

    ''' <summary>
    ''' Seconds from the status line's V: field, or the seek target once a seek completes.
    ''' </summary>
    Private _currentPos As Double
    ''' <summary>
    ''' Cached by TotalDuration; zero or less means it is not yet known.
    ''' </summary>
    Private _totalDuration As Double
    ''' <summary>
    ''' Stream bytes per second, derived lazily by EnsureByteRate; zero means it has not been
    ''' computed.
    ''' </summary>
    Private _byteRate As Integer

    ''' <summary>
    ''' WithEvents so that the host's FetcherBufferFull reaches OnBufferFull.
    ''' </summary>
    Private WithEvents _host As IMediaHost

    'Synchronize accesses via WithEvents
    Private WithEvents _mplayerProcess As MplayerProcess

    ''' <summary>
    ''' Window passed to each new engine. Its Resize reapplies subtitle styles, and its
    ''' width-to-height ratio enters the subtitle horizontal scale.
    ''' </summary>
    Private WithEvents _ownerWindow As Control

    'Managed by SetState
    Private _state As Integer

    ''' <summary>
    ''' Rectangle in unit coordinates of the area where the video is shown. Subtitle positions given
    ''' in percent of this area are mapped to percent of the whole frame.
    ''' </summary>
    Private _subtitleCalculationBounds As RectangleF

    ''' <summary>
    ''' Guards the replacement and disposal of _mplayerProcess in Open, Dispose, HotSwapped and
    ''' Restart, and the fallback read in QueryProperty.
    ''' </summary>
    Private _syncRoot As Object

    ''' <summary>
    ''' Original pixel size from the VIDEO_WIDTH and VIDEO_HEIGHT ID entries; -1 means not read yet.
    ''' </summary>
    Private _videoOrgWidth As Integer
    Private _videoOrgHeight As Integer

    ''' <summary>
    ''' Time of the last FetcherBufferFull, compared with TIMESPAN_1_SEC before any low-buffer
    ''' check.
    ''' </summary>
    Private _lastFetcherBufferFull As DateTime
    ''' <summary>
    ''' True while Open replaces the engine, so OnStatusLineReceived ignores lines until the new
    ''' engine is in place.
    ''' </summary>
    Private _opening As Boolean
    Private _ownerWindowSize As Size

    ''' <summary>
    ''' Non-null while a seek is running. Position returns it, so readers see the requested position
    ''' before the engine gets there.
    ''' </summary>
    Private _seekTarget As Double?
    ''' <summary>
    ''' Target of the seek actually sent. On DEMUXER_SEEK_COMPLETED it is compared with _seekTarget
    ''' to tell whether a newer target arrived meanwhile.
    ''' </summary>
    Private _lastSeek As Double
    ''' <summary>
    ''' Last ass_force_styles command sent, so identical commands are skipped. It is cleared for a
    ''' new engine so that the styles are sent again.
    ''' </summary>
    Private _lastForceStyleCommand As String
    Private _seekLock As Object

    ''' <summary>
    ''' The user's pause intent, kept apart from State so that Idle and Buffering know whether to
    ''' end in Paused or Playing.
    ''' </summary>
    Private _isPaused As Boolean

    ''' <summary>
    ''' Matches a status line: an optional A: audio time, the V: video time captured as pos, and the
    ''' last whitespace-preceded percentage captured as cacheFill. For example, "A: 12.3 V: 12.4
    ''' A-V: 0.010 ... 35%" gives pos 12.4 and cacheFill 35.
    ''' </summary>
    Public Shared ReadOnly StatusLineRegex As Regex =
        New Regex("^\s*(A:\s*[0-9.]+\s+)?V:\s*(?<pos>[0-9.]+)(\s+A-V:\s+)?.*\s+(?<cacheFill>\d+)%[^%]*$", _
                  RegexOptions.Compiled Or RegexOptions.Singleline Or RegexOptions.IgnorePatternWhitespace)

#Region "Event Handling"

    ''' <summary>
    ''' Raised by SetState only after its exchange succeeds, on the thread that made the change. The
    ''' class also handles it itself in MPlayerCore_StateChanged.
    ''' </summary>
    Public Event StateChanged As EventHandler(Of PlayerStateChangedEventArgs) _
        Implements IPlayerCore.StateChanged

#End Region

#Region "State Transition"

    ''' <summary>
    ''' Indexed first by the old state and then by the new state, both as PlayerState integer
    ''' values. SetState drops any transition whose entry is False.
    ''' </summary>
    Private Shared ReadOnly _validStateTransitionTable As Boolean()() = _
        New Boolean()() _
            {
                New Boolean() {True, True, True, True, True, True, True, True, True},
                New Boolean() {True, True, True, True, True, True, True, True, True},
                New Boolean() {True, True, True, True, True, True, True, True, True},
                New Boolean() {True, True, True, True, True, True, True, True, True},
                New Boolean() {False, True, False, False, False, False, True, True, False},
                New Boolean() {True, True, True, True, True, True, True, True, True},
                New Boolean() {False, False, False, False, False, False, False, False, False},
                New Boolean() {True, True, True, True, True, True, True, True, True},
                New Boolean() {True, True, False, False, True, False, True, True, True}
            }

#End Region

    ''' <summary>
    ''' Takes the engine settings from the configuration, follows their updates and pushes
    ''' volume, mute and subtitle styles to each new engine once it plays. Until the front end
    ''' lays out the video, subtitles are placed in the whole frame.
    ''' </summary>
    Public Sub New()
        _syncRoot = New Object
        _seekLock = New Object
        _subtitleCalculationBounds = New RectangleF(0, 0, 1, 1)
        InitVariables()
        AddHandler StateChanged, AddressOf MPlayerCore_StateChanged
        AddHandler ConfigurationManager.ConfigurationUpdated, AddressOf OnConfigurationUpdated
        ' Called once directly so that _config and _minCacheFill exist before any member reads
        ' them. No engine exists yet, so no commands go out.
        OnConfigurationUpdated(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Clears what belongs to the file last opened, so the next one starts from its beginning,
    ''' unpaused, with its size, duration and byte rate still to be learned.
    ''' </summary>
    Private Sub InitVariables()
        _currentPos = 0
        _totalDuration = 0
        _byteRate = 0
        _videoOrgWidth = -1
        _videoOrgHeight = -1
        _lastFetcherBufferFull = DateTime.MinValue
        _seekTarget = Nothing
        _lastSeek = 0
        ' Cleared so that the next SetForceStyles reaches the new engine even when the styles have
        ' not changed.
        _lastForceStyleCommand = Nothing
        _isPaused = False
        _frameStepping = False
        _temporarilyIncreaseMinCacheFill = False
    End Sub

#Region "IPlayerCore Members"

#Region "Properties"

    ''' <summary>
    ''' Read from the running engine. The setter clamps to -100..100 and sends an absolute value
    ''' (trailing 1) with pausing_keep, so a paused video stays paused.
    ''' </summary>
    Public Property Brightness As Integer Implements IPlayerCore.Brightness
        Get
            Return QueryIntegerProperty("brightness")
        End Get
        Set(ByVal value As Integer)
            If value > 100 Then
                value = 100
            End If
            If value < -100 Then
                value = -100
            End If

            SendCommand("pausing_keep brightness {0} 1", value)
        End Set
    End Property

    ''' <summary>
    ''' Same clamping and command form as Brightness.
    ''' </summary>
    Public Property Contrast As Integer Implements IPlayerCore.Contrast
        Get
            Return QueryIntegerProperty("contrast")
        End Get
        Set(ByVal value As Integer)
            If value > 100 Then
                value = 100
            End If
            If value < -100 Then
                value = -100
            End If

            SendCommand("pausing_keep contrast {0} 1", value)
        End Set
    End Property

    ''' <summary>
    ''' Returns -1 when the engine reported no AUDIO_ID entry. With tracks present, a switch_audio
    ''' answer of -1 is reported as track 0.
    ''' </summary>
    Public Property CurrentAudioTrackId As Integer Implements IPlayerCore.CurrentAudioTrackId
        Get
            If Not _mplayerProcess.IdEntries.ContainsKey("AUDIO_ID") Then
                Return -1
            Else
                Dim result = QueryIntegerProperty("switch_audio")
                If result = -1 Then
                    Return 0
                Else
                    Return result
                End If
            End If
        End Get
        Set(ByVal value As Integer)
            SendCommand("pausing_keep switch_audio {0}", value)
        End Set
    End Property

    ''' <summary>
    ''' Returns -1 when the engine reported no SUBTITLE_ID entry. Setting a track also reapplies
    ''' force styles and scale through TrySetForceStyles.
    ''' </summary>
    Public Property CurrentSubtitleTrackId As Integer Implements IPlayerCore.CurrentSubtitleTrackId
        Get
            If Not _mplayerProcess.IdEntries.ContainsKey("SUBTITLE_ID") Then
                Return -1
            End If
            Return QueryIntegerProperty("sub_demux")
        End Get
        Set(ByVal value As Integer)
            SendCommand("pausing_keep sub_demux {0}", value)
            TrySetForceStyles()
        End Set
    End Property

    ''' <summary>
    ''' A VIDEO_ASPECT of 0 means the engine gave no aspect; both callers then fall back to the
    ''' pixel size.
    ''' </summary>
    Private Function GetDisplayAspectRatioInternal() As Double
        Return Double.Parse(_mplayerProcess.IdEntries("VIDEO_ASPECT"), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Throws before initialization or after disposal, and returns 1 in the Idle states or without
    ''' an engine. Otherwise it returns VIDEO_ASPECT, or VideoSize width over height when that is 0.
    ''' For example, 720x480 with aspect 0 gives 1.5.
    ''' </summary>
    Public ReadOnly Property DisplayAspectRatio As Double _
        Implements IPlayerCore.DisplayAspectRatio
        Get
            If State = Common.PlayerState.Disposed OrElse State = Common.PlayerState.Uninitialized Then
                Throw New InvalidOperationException("Invalid state")
            End If

            If State = Common.PlayerState.Idle OrElse _
               State = Common.PlayerState.IdleFullScreen Then
                'MPlayer doesn't store correct DAR information in this mode, so we return 1 in all cases
                Return 1
            End If

            If _mplayerProcess Is Nothing Then
                Return 1
            End If

            Dim dar As Double = GetDisplayAspectRatioInternal()
            If dar = 0 Then
                dar = VideoSize.Width/VideoSize.Height
            End If
            Return dar
        End Get
    End Property

    ''' <summary>
    ''' Constant 1, used as a factor in GetSubtitleARCompensationScaleX.
    ''' </summary>
    Public ReadOnly Property DisplayAspectRatioWithBlackBorders As Double _
        Implements IPlayerCore.DisplayAspectRatioWithBlackBorders
        Get
            Return 1
        End Get
    End Property

    Public Property Gamma As Integer Implements IPlayerCore.Gamma
        Get
            Return QueryIntegerProperty("gamma")
        End Get
        Set(ByVal value As Integer)
            If value > 100 Then
                value = 100
            End If
            If value < -100 Then
                value = -100
            End If

            SendCommand("pausing_keep gamma {0} 1", value)
        End Set
    End Property

    ''' <summary>
    ''' Read from the configuration, so it is valid without an engine. The setter stores the value
    ''' first, so it is kept even when SendCommand drops the command because no engine is running.
    ''' </summary>
    Public Property Muted As Boolean Implements IPlayerCore.Muted
        Get
            Return _config.Muted
        End Get
        Set(ByVal value As Boolean)
            _config.Muted = value
            SendCommand("pausing_keep mute {0}", If(value, 1, 0))
        End Set
    End Property

    ''' <summary>
    ''' Sends an absolute seek (mode 2) to _seekTarget between pause_before_seek yes and no, then
    ''' enters Buffering and raises the cache threshold for the refill. Callers hold _seekLock and
    ''' have set _seekTarget; _lastSeek records what was sent.
    ''' </summary>
    Private Sub DoSeek()
        _lastSeek = _seekTarget.Value
        SendCommand("pausing_keep_force set_property pause_before_seek yes")
        SendCommand("pausing_keep seek {0} 2", _seekTarget.Value)
        SendCommand("pausing_keep_force set_property pause_before_seek no")
        SetState(PlayerState.Buffering)

        _temporarilyIncreaseMinCacheFill = True
    End Sub

    ''' <summary>
    ''' Setting a value starts a seek only when none is pending; otherwise it just replaces the
    ''' target. For example, setting 10 and then 20 quickly sends one seek to 10. On its completion
    ''' _lastSeek (10) differs from the target (20), so a seek to 20 follows.
    ''' </summary>
    Public Property Position As Double Implements IPlayerCore.Position
        Get
            Return If(_seekTarget, _currentPos)
        End Get
        Set(ByVal value As Double)
            SyncLock _seekLock
                Dim seeking = _seekTarget.HasValue
                _seekTarget = value
                If Not seeking Then
                    DoSeek()
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Same clamping and command form as Brightness.
    ''' </summary>
    Public Property Saturation As Integer Implements IPlayerCore.Saturation
        Get
            Return QueryIntegerProperty("saturation")
        End Get
        Set(ByVal value As Integer)
            If value > 100 Then
                value = 100
            End If
            If value < -100 Then
                value = -100
            End If

            SendCommand("pausing_keep saturation {0} 1", value)
        End Set
    End Property

    ''' <summary>
    ''' Setting the WithEvents field to Nothing first detaches the handler from the old
    ''' SubtitleSettings before the new object is attached.
    ''' </summary>
    Private Sub SetConfigurationObject(config As MPlayerConfiguration)
        _subtitleSettings = Nothing
        _config = config
        If config IsNot Nothing Then
            _subtitleSettings = config.SubtitleSettings
        End If
    End Sub

    ''' <summary>
    ''' _state is an Integer so that SetState can use Interlocked.CompareExchange on it.
    ''' </summary>
    Public ReadOnly Property State As PlayerState Implements IPlayerCore.State
        Get
            Return CType(_state, PlayerState)
        End Get
    End Property

    ''' <summary>
    ''' The setter stores the alignment in the configuration and sends it through
    ''' UpdateSubtitleAlignment.
    ''' </summary>
    Public Property SubtitleAlignment As SubtitleAlignment _
        Implements IPlayerCore.SubtitleAlignment
        Get
            Return _config.SubtitleSettings.Alignment
        End Get
        Set(ByVal value As SubtitleAlignment)
            _config.SubtitleSettings.Alignment = value
            UpdateSubtitleAlignment()
        End Set
    End Property

    ''' <summary>
    ''' Rejects rectangles outside the unit square. After a change, it re-sets SubtitlePosition to
    ''' its old value so the subtitle keeps its place relative to the new bounds. The old value is
    ''' read before the bounds change because the getter divides by them.
    ''' </summary>
    Public Property SubtitleCalculationBounds As RectangleF _
        Implements IPlayerCore.SubtitleCalculationBounds
        Get
            Return _subtitleCalculationBounds
        End Get
        Set(ByVal value As RectangleF)
            If value.Left < 0 OrElse _
               value.Top < 0 OrElse _
               value.Right > 1 OrElse _
               value.Bottom > 1 Then
                Throw New ArgumentException("Bounds must be in (0, 0, 1, 1).", "value")
            End If

            Log.DebugFormat("New subtitle bounds: {0}", value)
            If _subtitleCalculationBounds.Equals(value) Then
                Return
            End If

            Dim oldSubtitlePosition As Integer = SubtitlePosition

            _subtitleCalculationBounds = value

            SubtitlePosition = oldSubtitlePosition
        End Set
    End Property

    ''' <summary>
    ''' Maps a percentage within the bounds to a percentage of the whole frame. For example, Top
    ''' 0.1, Height 0.8 and pos 50 give 50*0.8+10 = 50, and pos 100 gives 90.
    ''' </summary>
    Private Function GetSubtitlePositionInBounds(pos As Integer) As Double
        Return pos * _subtitleCalculationBounds.Height + _subtitleCalculationBounds.Top * 100.0
    End Function

    ''' <summary>
    ''' With libass the stored setting is returned. Otherwise sub_pos from the engine is mapped back
    ''' into the bounds, the inverse of GetSubtitlePositionInBounds: sub_pos 90 with Top 0.1 and
    ''' Height 0.8 gives (90-10)/0.8 = 100.
    ''' </summary>
    Public Property SubtitlePosition As Integer Implements IPlayerCore.SubtitlePosition
        Get
            If _config.SubtitleSettings.EnableLibass Then
                Return _config.SubtitleSettings.Position
            Else
                Return _
                    CInt(
                        Math.Round(
                            CType(
                                (QueryIntegerProperty("sub_pos") - _subtitleCalculationBounds.Top*100F)/
                                _subtitleCalculationBounds.Height,
                                [Double])))
            End If
        End Get
        Set(ByVal value As Integer)
            ' The value is clamped to 0..100 before it is stored, so the stored setting always
            ' stays a valid percentage.
            Dim newPos = Math.Max(0, Math.Min(100, value))

            _config.SubtitleSettings.Position = newPos

            Dim intPos As Integer
            Dim realValue = GetSubtitlePositionInBounds(newPos)
            Try
                intPos = Convert.ToInt32(realValue)
            Catch ex As OverflowException
                Log.FatalFormat("Bug: Shouldn't overflow here. Double value: {0}", realValue)
                Throw
            End Try

            SendCommand("pausing_keep sub_pos {0} 1", intPos)

            UpdateSubtitleAlignment()

            ' With libass the position travels as the vertical margin in the force styles, so
            ' those styles are rebuilt.
            If _config.SubtitleSettings.EnableLibass Then
                SetForceStyles()
            End If
        End Set
    End Property

    ''' <summary>
    ''' With libass the size is divided by ASS_FONT_SCALE_COEFFICIENT before sending, and the
    ''' SubtitleSize getter multiplies it back, so callers use the same units either way.
    ''' </summary>
    Private Sub SendSubScaleCommand(value As Double)
        SendCommand("pausing_keep sub_scale {0} 1", value/If(_config.SubtitleSettings.EnableLibass, PlayerCoreUtils.ASS_FONT_SCALE_COEFFICIENT, 1))
    End Sub

    Public Property SubtitleSize As Double Implements IPlayerCore.SubtitleSize
        Get
            Return QueryDoubleProperty("sub_scale")*If(_config.SubtitleSettings.EnableLibass, PlayerCoreUtils.ASS_FONT_SCALE_COEFFICIENT, 1)
        End Get
        Set(ByVal value As Double)
            SendSubScaleCommand(value)
            _config.SubtitleSettings.Size = value
        End Set
    End Property

    ''' <summary>
    ''' Throws without a started engine. The value is resolved once and cached: first from the
    ''' LENGTH ID entry, then from the SEEKABLE branch, and last by querying the engine's length
    ''' property.
    ''' </summary>
    Public ReadOnly Property TotalDuration As Double Implements IPlayerCore.TotalDuration
        Get
            If _mplayerProcess Is Nothing OrElse Not _mplayerProcess.IsStarted Then
                Throw New InvalidOperationException("MPlayer is not started.")
            End If

            If _totalDuration <= 0 Then
                Dim result As String = Nothing
                If _mplayerProcess.IdEntries.TryGetValue("LENGTH", result) Then
                    Double.TryParse(result, Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.InvariantCulture, _totalDuration)
                End If

                If _totalDuration <= 0 Then
                    Dim seekable As Integer
                    Dim seekableResult As String = Nothing
                    If _
                        _mplayerProcess.IdEntries.TryGetValue("SEEKABLE", seekableResult) AndAlso _
                        Integer.TryParse(seekableResult, seekable) Then
                        Log.Warn("The file is not seekable.")
                        _totalDuration = Integer.MaxValue
                    Else
                        Log.Warn("Can't get total duration from ID dictionary. Maybe the mplayer build is unpatched.")
                        _totalDuration = QueryDoubleProperty("length")
                    End If
                End If
            End If

            Return _totalDuration
        End Get
    End Property

    ''' <summary>
    ''' Empty until the width and height are known. The width is recomputed from the height and the
    ''' display aspect: 720x576 with VIDEO_ASPECT 1.7778 gives 1024x576.
    ''' </summary>
    Public ReadOnly Property VideoSize As Size Implements IPlayerCore.VideoSize
        Get
            If Not EnsureVideoOriginalSizeValues() Then
                Return Size.Empty
            End If
            ' After Stop the cached size stays, but no process is left to report the aspect.
            Dim dar As Double = If(_mplayerProcess Is Nothing, 0, GetDisplayAspectRatioInternal())
            If dar <= 0 Then
                Return New Size(_videoOrgWidth, _videoOrgHeight)
            Else
                Return New Size(CInt(_videoOrgHeight*dar), _videoOrgHeight)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Clamped to 0..100 and stored rounded. The get_property that follows makes the engine answer,
    ''' and AnsHandler_Volume writes the engine's actual value back to the configuration.
    ''' </summary>
    Public Property Volume As Double Implements IPlayerCore.Volume
        Get
            Return _config.Volume
        End Get
        Set(ByVal value As Double)
            If value < 0 Then
                value = 0
            End If
            If value > 100 Then
                value = 100
            End If

            _config.Volume = CInt(value)

            SendCommand("pausing_keep_force volume {0} 1", value)
            SendCommand("pausing_keep_force get_property volume")
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Each 0.25 step reads the current scale from the engine, so an engine must be running.
    ''' </summary>
    Public Sub DecreaseSubtitleSize() Implements IPlayerCore.DecreaseSubtitleSize
        SubtitleSize -= 0.25
    End Sub

    ''' <summary>
    ''' In Buffering it ends buffering as if the host's buffer had filled, which calls Play and sets
    ''' Playing. In other states it simply resumes.
    ''' </summary>
    Public Sub ForcePlay() Implements IPlayerCore.ForcePlay
        LoggingUtils.Enter(Log, "ForcePlay")
        _isPaused = False
        If State = PlayerState.Buffering Then
            OnBufferFull(Me, EventArgs.Empty)
        Else
            Play()
        End If
    End Sub

    Public Function GetAudioInfos() As TrackInfo() Implements IPlayerCore.GetAudioInfos
        Return GetTrackInfos(TrackType.Audio)
    End Function

    Public Function GetSubtitleInfos() As TrackInfo() Implements IPlayerCore.GetSubtitleInfos
        Return GetTrackInfos(TrackType.Subtitle)
    End Function

    Public Sub IncreaseSubtitleSize() Implements IPlayerCore.IncreaseSubtitleSize
        SubtitleSize += 0.25
    End Sub

    ''' <summary>
    ''' Must run before Open, which creates each engine in this window.
    ''' </summary>
    Public Sub Initialize(ownerWindow As Control) _
        Implements IPlayerCore.Initialize
        Log.Info("Initializing MPlayer...")
        _ownerWindow = ownerWindow
        _ownerWindowSize = ownerWindow.Size
    End Sub

    Public Sub Open(host As IMediaHost, type As VideoType) _
        Implements IPlayerCore.Open
        Open(host, type, 0)
    End Sub

    ''' <summary>
    ''' Under _syncRoot it detaches and disposes the previous engine, enters Idle or IdleFullScreen
    ''' by type, resets per-file state and creates an engine at startPosition.
    ''' </summary>
    Public Sub Open(host As IMediaHost, type As VideoType, startPosition As Double) _
        Implements IPlayerCore.Open
        If State = PlayerState.Disposed Then
            Log.Warn("Open is called after disposal.")
            Return
        End If

        Dim oldValue As MplayerProcess
        SyncLock _syncRoot
            _opening = True
            _host = host

            Log.InfoFormat("Opening file: {0}", host.Url)

            ' The field is cleared before disposal so that handlers on other threads see Nothing.
            ' The barrier publishes that before the status line handler is removed.
            oldValue = _mplayerProcess
            _mplayerProcess = Nothing
            Thread.MemoryBarrier()
            If oldValue IsNot Nothing Then
                RemoveHandler oldValue.StatusLineReceived, AddressOf OnStatusLineReceived
            End If
            Thread.Sleep(0)

            If type = VideoType.LocalFile Then
                SetState(PlayerState.Idle)
            ElseIf type = VideoType.NetworkStream Then
                SetState(PlayerState.IdleFullScreen)
            Else
                Throw New NotImplementedException("Unknown video type.")
            End If

            If oldValue IsNot Nothing Then
                oldValue.Dispose()
            End If

            DisposeMPlayerProcess()
            InitVariables()

            ' Dispose sets Disposed before taking _syncRoot, so it can land while Open runs; in
            ' that case no new engine is created.
            If State = PlayerState.Disposed Then
                Log.Info("Dispose is called during open.")
                Return
            End If

            _mplayerProcess = New MplayerProcess(_ownerWindow, host.Url, startPosition)

            _opening = False
        End SyncLock
    End Sub


    ''' <summary>
    ''' pausing_keep_force keeps the engine's pause state through this command, so the set_property
    ''' alone decides it.
    ''' </summary>
    Private Sub SendPauseCommand()
        SendCommand("pausing_keep_force set_property pause yes")
    End Sub

    ''' <summary>
    ''' The intent is recorded before the command, so handlers that check _isPaused already see it.
    ''' </summary>
    Public Sub Pause() Implements IPlayerCore.Pause
        _isPaused = True

        SendPauseCommand()
    End Sub

    ''' <summary>
    ''' Sent without a pausing prefix, so the engine runs after the command.
    ''' </summary>
    Public Sub Play() Implements IPlayerCore.Play
        _isPaused = False

        SendCommand("set_property pause no")
    End Sub

    Public Sub ToggleFullScreen() Implements IPlayerCore.ToggleFullScreen
        SendCommand("pausing_keep vo_fullscreen")
    End Sub

    ''' <summary>
    ''' Flips the configuration and the engine separately, then asks the engine for mute so that
    ''' AnsHandler_Muted sets the configuration to the engine's actual state.
    ''' </summary>
    Public Sub ToggleMute() Implements IPlayerCore.ToggleMute
        _config.Muted = Not _config.Muted
        SendCommand("pausing_keep mute")
        SendCommand("pausing_keep_force get_property mute")
    End Sub

    ''' <summary>
    ''' Outside Playing and Paused only the intent flips. It is applied later, when buffering ends
    ''' or when the first status line arrives in Idle.
    ''' </summary>
    Public Sub TogglePause() Implements IPlayerCore.TogglePause
        If State <> PlayerState.Playing AndAlso _
           State <> PlayerState.Paused Then
            _isPaused = Not _isPaused
            Return
        End If

        If Not _isPaused Then
            Pause()
        Else
            Play()
        End If
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Sets Disposed first so that an Open in progress stops before creating an engine. Then, under
    ''' the lock, it stops and disposes the engine, kills the font cache builder and unsubscribes
    ''' from configuration updates. Later calls only reach the base.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Log.Info("Dispose called")
        If disposing Then
            If State <> PlayerState.Disposed Then
                SetState(PlayerState.Disposed)
                SyncLock _syncRoot
                    If _mplayerProcess IsNot Nothing Then
                        _mplayerProcess.ForceStop()
                        DisposeMPlayerProcess()
                    End If
                    _mplayerProcess = Nothing
                    _host = Nothing
                    FontConfigCacheBuilder.KillBuilderProcess()
                End SyncLock

                RemoveHandler ConfigurationManager.ConfigurationUpdated, AddressOf OnConfigurationUpdated
            End If
        Else
            Log.Warn("The component is being finalized, this shouldn't happen. Check your code.")
        End If

        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Lock-free transition. It reads _state and returns if the state is the same or the table
    ''' forbids the change; otherwise it tries CompareExchange. If another thread changed _state in
    ''' between, the loop rereads it and checks again, and only the winning thread raises
    ''' StateChanged with the state it replaced.
    ''' </summary>
    Protected Sub SetState(state As PlayerState)
        Do
            If _state = CInt(state) Then
                Return
            End If

            Dim oldState = CType(_state, PlayerState)

            If Not _validStateTransitionTable(oldState)(state) Then
                Return
            End If

            ' StackFrame(1) gives the name of the method that requested the change.
            Log.InfoFormat("State change: {0}, caller: {1}", state.ToString, New StackFrame(1).GetMethod().Name)

            If Interlocked.CompareExchange(_state, CInt(state), CInt(oldState)) = CInt(oldState) Then
                RaiseEvent StateChanged(Me, New PlayerStateChangedEventArgs(oldState, state))

                Return
            End If

            Log.Debug("Conflicting state change, retrying...")
        Loop
    End Sub

#Region "Action Handlers"

#Region "ANS Handlers"

    ''' <summary>
    ''' Handles answers to the cache_fill queries sent while buffering. Above the threshold,
    ''' buffering ends in Paused, which triggers FrameStep, or in ForcePlay. Otherwise it asks again
    ''' after a timeout. For example, with CacheMinPercentage 15 after a seek, more than 30 is
    ''' needed, so 25 makes it ask again.
    ''' </summary>
    Private Sub AnsHandler_CacheFill(e As AnswerReceivedEventArgs)
        If State <> PlayerState.Buffering Then
            'State is changed. (Possible cause: Seek)
            Return
        End If

        If _
            Integer.Parse(e.Value) >
            (If(_temporarilyIncreaseMinCacheFill, Math.Min(40, _config.CacheMinPercentage*2), _config.CacheMinPercentage)) Then
            _temporarilyIncreaseMinCacheFill = False
            If _isPaused Then
                SetState(PlayerState.Paused)
            Else
                ForcePlay()
            End If
        Else
            'Not enough
            Utils.SetTimeout(AddressOf SendQueryCacheCommand, Nothing, 1000)
        End If
    End Sub

    ''' <summary>
    ''' The engine answers "yes" when muted; any other value counts as unmuted.
    ''' </summary>
    Private Sub AnsHandler_Muted(e As AnswerReceivedEventArgs)
        _config.Muted = (e.Value = "yes")
    End Sub

    ''' <summary>
    ''' The answer is parsed with invariant culture and rounded, so 49.6 is stored as 50.
    ''' </summary>
    Private Sub AnsHandler_Volume(e As AnswerReceivedEventArgs)
        _config.Volume = CInt(Math.Round(Double.Parse(e.Value, Globalization.CultureInfo.InvariantCulture)))
    End Sub

#End Region

#Region "ID Handlers"

#End Region

#End Region

    ''' <summary>
    ''' Keys without a registered handler are ignored.
    ''' </summary>
    Private Shared Sub InvokeHandler(Of T)(handlers As IDictionary(Of String, Action(Of T)), key As String, param As T)
        Dim action As Action(Of T) = Nothing
        If Not handlers.TryGetValue(key, action) Then
            Return
        End If
        action(param)
    End Sub

#Region "MPlayerProcess Event Handlers"

#Region "ANSReceived"

    Private Sub _mplayerProcess_ANSReceived(sender As Object, e As AnswerReceivedEventArgs) _
        Handles _mplayerProcess.ANSReceived

        ' A Static local in an instance method is built once per instance, on the first answer;
        ' keys match case-insensitively.
        Static handlers As New Dictionary(Of String, Action(Of AnswerReceivedEventArgs))(StringComparer.InvariantCultureIgnoreCase) _
            From {
                {"cache_fill", AddressOf AnsHandler_CacheFill},
                {"mute", AddressOf AnsHandler_Muted},
                {"volume", AddressOf AnsHandler_Volume}
                }

        InvokeHandler(handlers, e.Key, e)
    End Sub

#End Region

    Private Sub _mplayerProcess_HotSwapping(sender As Object, e As CancelEventArgs) _
        Handles _mplayerProcess.HotSwapping
        e.Cancel = _state = 7 OrElse _state = 8
    End Sub

    ''' <summary>
    ''' Takes over the new engine, which starts at the old position once this returns. The old
    ''' one is stopped first, as both draw into the same window. The new engine opens like a new
    ''' file, so its first status line brings back volume, mute and subtitle styles.
    ''' </summary>
    Private Sub _mplayerProcess_HotSwapped(sender As Object, e As HotSwapEventArgs) _
        Handles _mplayerProcess.HotSwapped
        SyncLock _syncRoot
            _mplayerProcess = e.NewProcess
            _lastForceStyleCommand = Nothing
            SetState(PlayerState.Idle)
            e.Processed = True
        End SyncLock
        ' The old engine is disposed outside the lock, after the new one has been published.
        DirectCast(sender, MplayerProcess).Dispose()
    End Sub

    ''' <summary>
    ''' While buffering, the engine's "Connecting to server" output sends the first cache_fill
    ''' query, and AnsHandler_CacheFill repeats it from there.
    ''' </summary>
    Private Sub _mplayerProcess_UncategorizedStdOutDataReceived(sender As Object, e As StandardStreamDataReceivedEventArgs) _
        Handles _mplayerProcess.UncategorizedStdOutDataReceived
        If Not State = PlayerState.Buffering Then
            Return
        End If

        If e.Data.Contains("Connecting to server") Then
            SendQueryCacheCommand(Nothing)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Clears the field before disposing, so handlers that check _mplayerProcess see Nothing while
    ''' disposal runs.
    ''' </summary>
    Private Sub DisposeMPlayerProcess()
        If _mplayerProcess IsNot Nothing Then
            With _mplayerProcess
                _mplayerProcess = Nothing
                .Dispose()
            End With
        End If
    End Sub

    ''' <summary>
    ''' Reads the width and height from ID entries once and caches them. Returns False without an
    ''' engine or while either key is missing; a NullReferenceException resets both to -1.
    ''' </summary>
    Private Function EnsureVideoOriginalSizeValues() As Boolean
        If _videoOrgWidth > -1 AndAlso _videoOrgHeight > -1 Then
            Return True
        End If

        If _mplayerProcess Is Nothing Then
            Return False
        End If

        Try
            If _
                Not _mplayerProcess.IdEntries.ContainsKey("VIDEO_WIDTH") OrElse _
                Not _mplayerProcess.IdEntries.ContainsKey("VIDEO_HEIGHT") Then
                Return False
            End If
            _videoOrgWidth = Integer.Parse(_mplayerProcess.IdEntries("VIDEO_WIDTH"))
            _videoOrgHeight = Integer.Parse(_mplayerProcess.IdEntries("VIDEO_HEIGHT"))
        Catch ex As NullReferenceException
            _videoOrgWidth = -1
            _videoOrgHeight = -1
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Throws until the LENGTH ID entry exists. The AUDIO_ID or SUBTITLE_ID entry gives the highest
    ''' id, and per-track keys use the prefix's first letter, so audio track 0 reads AID_0_NAME and
    ''' AID_0_LANG. A missing name becomes "" and a missing language "und".
    ''' </summary>
    Private Function GetTrackInfos(type As TrackType) As TrackInfo()
        If Not _mplayerProcess.IdEntries.ContainsKey("LENGTH") Then
            Throw New InvalidOperationException("Track infomation is not available yet")
        End If

        Dim keyPrefix = type.ToString.ToUpperInvariant
        If Not _mplayerProcess.IdEntries.ContainsKey(keyPrefix & "_ID") Then
            Return New TrackInfo() {}
        End If

        Dim maxId As Integer
        Dim maxIdStr As String

        Dim result = New List(Of TrackInfo)()

        maxIdStr = _mplayerProcess.IdEntries(keyPrefix & "_ID")

        If Not Integer.TryParse(maxIdStr, maxId) Then
            'mplayer plays a frame of video before it outputs these IDs. On MKV files with multiple audio tracks, mplayer's demuxer outputs alongside video frames. This can cause unexpected output.
            Log.WarnFormat("ID value ""{0}"" is corrupted, trying to extract correct value.", maxIdStr)
            ' Keeps only the leading digits: "3V: 1.2" gives 3, and a value with no leading digit
            ' gives 0.
            maxId = 0
            For Each c As Char In maxIdStr
                If Not Char.IsDigit(c) Then
                    Exit For
                End If

                maxId *= 10
                maxId += Integer.Parse(c)
            Next
        End If

        Dim name, lang As String
        name = ""
        lang = ""

        ' The bounds are inclusive, so a highest id of 2 lists three tracks.
        For i = 0 To maxId
            _mplayerProcess.IdEntries.TryGetValue(String.Format("{0}ID_{1}_NAME", keyPrefix.Substring(0, 1), i),
                                         name)
            _mplayerProcess.IdEntries.TryGetValue(String.Format("{0}ID_{1}_LANG", keyPrefix.Substring(0, 1), i),
                                         lang)

            result.Add(New TrackInfo(i, type, If(name, ""), If(lang, "und")))
        Next

        Return result.ToArray()
    End Function

    ''' <summary>
    ''' The next status line is taken as this step: it clears the flag instead of moving the state
    ''' to Playing.
    ''' </summary>
    Private Sub FrameStep()
        _frameStepping = True
        SendCommand("pausing_keep get_property pause")
    End Sub

    ''' <summary>
    ''' Replays the stored volume, mute and force styles to an engine that has just started playing.
    ''' </summary>
    Private Sub InitializeStateOnPlay()
        Volume = _config.Volume
        Muted = _config.Muted

        SetForceStyles()
    End Sub

    ''' <summary>
    ''' The first Idle to Playing (or IdleFullScreen to PlayingFullScreen) pushes the stored
    ''' settings; Buffering to Paused triggers FrameStep.
    ''' </summary>
    Private Sub MPlayerCore_StateChanged(sender As Object, e As PlayerStateChangedEventArgs)
        If (e.OldState = PlayerState.Idle AndAlso e.NewState = PlayerState.Playing) OrElse
           (e.OldState = PlayerState.IdleFullScreen AndAlso e.NewState = PlayerState.PlayingFullScreen) Then
            InitializeStateOnPlay()
        End If

        If e.OldState = PlayerState.Buffering AndAlso e.NewState = PlayerState.Paused Then
            FrameStep()
        End If
    End Sub

    ''' <summary>
    ''' Also called directly by ForcePlay. The recorded time holds off the low-buffer check for one
    ''' second.
    ''' </summary>
    Private Sub OnBufferFull(sender As Object, e As EventArgs) _
        Handles _host.FetcherBufferFull
        LoggingUtils.Verbose(Log, "OnBufferFull")

        _lastFetcherBufferFull = DateTime.Now

        If State = PlayerState.Buffering Then
            If _isPaused Then
                SetState(PlayerState.Paused)
            Else
                Play()
                SetState(PlayerState.Playing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adopts the new configuration. With an engine present, it reapplies subtitle size and
    ''' position through the properties, which send commands, and then the styles.
    ''' </summary>
    Private Sub OnConfigurationUpdated(sender As Object, e As EventArgs)
        SetConfigurationObject(ConfigurationManager.GetConfiguration(Of MPlayerConfiguration))

        _minCacheFill = _config.MinCacheFill

        If _mplayerProcess Is Nothing Then
            Return
        End If

        With _config.SubtitleSettings
            SubtitleSize = .Size
            SubtitlePosition = .Position
        End With
        SetForceStyles()
    End Sub

#Region "ID Handlers"

    ''' <summary>
    ''' Outside Buffering, with the user paused and no seek pending, it enters Paused. In Playing
    ''' without user pause, it sends play again.
    ''' </summary>
    Private Sub IdHandler_Paused(e As IdReceivedEventArgs)
        If State <> PlayerState.Buffering AndAlso _isPaused AndAlso
           Not _seekTarget.HasValue Then
            SetState(PlayerState.Paused)
        ElseIf State = PlayerState.Playing AndAlso Not _isPaused Then
            Play()
        End If
    End Sub

    ''' <summary>
    ''' If the target changed after the seek was sent, a new seek starts at once. Otherwise the
    ''' target becomes the position, and cache polling starts so AnsHandler_CacheFill can end the
    ''' Buffering that DoSeek began.
    ''' </summary>
    Private Sub IdHandler_DEMUXER_SEEK_COMPLETED(e As IdReceivedEventArgs)
        'Seek completed

        Dim seekTarget = _seekTarget

        ' A report with no pending target (a loop restart, say) starts no seek. The target is
        ' read once here; DoSeek reads it again under the lock.
        If seekTarget.HasValue AndAlso _lastSeek <> seekTarget.Value Then
            'There is another seek task
            SyncLock _seekLock
                DoSeek()
            End SyncLock
        Else
            If seekTarget.HasValue Then
                SyncLock _seekLock
                    _currentPos = seekTarget.Value
                    _seekTarget = Nothing
                End SyncLock
            End If
            'Query cache here is workaround for mplayer's ANS_cache_fill bug.
            SendQueryCacheCommand(Nothing)
        End If

    End Sub

#End Region

    Private Sub OnIDReceived(sender As Object, e As IdReceivedEventArgs) _
        Handles _mplayerProcess.IDReceived

        ' Built once per instance; only PAUSED and DEMUXER_SEEK_COMPLETED are acted on.
        Static handlers As New Dictionary(Of String, Action(Of IdReceivedEventArgs))(StringComparer.InvariantCultureIgnoreCase) _
            From _
            {
                {"PAUSED", AddressOf IdHandler_Paused},
                {"DEMUXER_SEEK_COMPLETED", AddressOf IdHandler_DEMUXER_SEEK_COMPLETED}
                }

        InvokeHandler(handlers, e.Key, e)
    End Sub

    ''' <summary>
    ''' Moves to Closed and drops the engine. An EOF reason is a normal end and is only logged; any
    ''' other reason is logged with the exit code in hex (255 shows as FF) and the signal, then
    ''' reported through ErrorReportManager.
    ''' </summary>
    Private Sub OnMPlayerExceptionallyExited(sender As Object, e As ExceptionallyExitedEventArgs) _
        Handles _mplayerProcess.ExceptionallyExited
        Log.Debug("OnMPlayerExceptionallyExited")

        Dim reason As String = If(String.IsNullOrEmpty(e.ExitReason), "<UNKNOWN>", e.ExitReason)

        SetState(PlayerState.Closed)

        DisposeMPlayerProcess()

        If reason = "EOF" Then
            Log.Info("The video has been fully played.")
            Return
        End If
        Dim message As String =
            String.Format("MPlayer exceptionally exited, exit code: {0:X}, exit reason: {1}", e.ExitCode, reason)
        If Not String.IsNullOrEmpty(e.Signal) Then
            message &= String.Format(", signal {0}", e.Signal)
        End If
        Log.Error(message)

        ErrorReportManager.Instance.GenerateReport("MPlayer bug", message)
    End Sub

    ''' <summary>
    ''' Computed once as stream length over TotalDuration, from the STREAM_LENGTH ID entry or else
    ''' the stream_length property. For example, 700,000,000 bytes over 3,500 s gives 200,000.
    ''' </summary>
    Private Sub EnsureByteRate()
        If _byteRate > 0 Then
            Return
        End If
        Dim streamLength As Long = 0

        Dim length As String = Nothing
        If _mplayerProcess.IdEntries.TryGetValue("STREAM_LENGTH", length) Then
            Long.TryParse(length, streamLength)
        End If

        If streamLength = 0 Then
            streamLength = QueryLongProperty("stream_length")
        End If

        _byteRate = CInt(streamLength/TotalDuration)
    End Sub

    ''' <summary>
    ''' Never low at or above _minCacheFill, and always low below it with more than 120 s left.
    ''' Otherwise a fill of 0 is not low; anything else compares the cached bytes with 80% of the
    ''' bytes still to play. For example, 60 s at 200,000 B/s needs 9,600,000 bytes, while CacheSize
    ''' 16384 at 50% holds 8,388,608, so it is low.
    ''' </summary>
    Private Function IsLowBuffer(cacheFill As Integer) As Boolean
        If cacheFill >= _minCacheFill Then
            'The cache becomes healthy after playing
            Return False
        End If

        Dim secondsToBePlayed As Double = TotalDuration - Position

        'The last few seconds don't need cache
        If secondsToBePlayed > 120 Then
            Return True
        End If

        If cacheFill = 0 Then
            'First frame is not fetched or end of the video
            Return False
        End If

        EnsureByteRate()

        Dim minCacheFillBytes As Integer = _
            CInt(secondsToBePlayed*_byteRate*0.8)

        Return cacheFill/100*_config.CacheSize*1024 < minCacheFillBytes
    End Function

    ''' <summary>
    ''' Ignores lines from an engine that is no longer current, and lines that arrive while opening.
    ''' It parses the position, then makes at most one state move per line.
    ''' </summary>
    Private Sub OnStatusLineReceived(sender As Object, e As StatusLineReceivedEventArgs) _
        Handles _mplayerProcess.StatusLineReceived
        If _mplayerProcess Is Nothing OrElse _mplayerProcess IsNot sender Then
            Return
        End If

        If _opening Then
            Return
        End If

        Try
            Dim match = e.Match

            LoggingUtils.VerboseFormat(Log, "STATUSLINE: {0}", match.Value)

            _currentPos = Double.Parse(match.Groups("pos").Value, Globalization.CultureInfo.InvariantCulture)

            Dim cacheFill As Integer

            ' The low-buffer check runs only in Playing and more than a second after the last
            ' FetcherBufferFull.
            If _
                (Date.Now - _lastFetcherBufferFull > TIMESPAN_1_SEC) AndAlso _
                Int32.TryParse(match.Groups("cacheFill").Value, cacheFill) AndAlso State = PlayerState.Playing AndAlso
                IsLowBuffer(cacheFill) Then
                'State changes to Buffering
                Log.Debug("Low buffer")
                ' Pauses the engine, enters Buffering and starts cache polling, which
                ' AnsHandler_CacheFill ends.
                SendPauseCommand()
                SetState(PlayerState.Buffering)
                SendQueryCacheCommand(Nothing)
            ElseIf State = PlayerState.IdleFullScreen Then
                'Received first status line
                SetState(PlayerState.PlayingFullScreen)
                ' Network streams start playing on their first status line, and the engine is also
                ' given a loop command.
                SendCommand("loop 9999 1")
            ElseIf State = PlayerState.Idle AndAlso _isPaused Then
                'Received first status line
                SetState(PlayerState.Paused)
            ElseIf State <> PlayerState.Buffering AndAlso Not _opening Then
                ' A line that follows a frame step only clears the flag, so the state stays
                ' Paused.
                If _frameStepping Then
                    _frameStepping = False
                ElseIf Not _isPaused Then
                    SetState(PlayerState.Playing)
                End If
            ElseIf State = PlayerState.Buffering Then
                'Restore pause
                SendCommand("pausing_keep_force set_property pause yes")
            End If
        Catch ex As Exception When (TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is NullReferenceException) AndAlso
                                   _mplayerProcess IsNot sender
            ' Stop closed the engine, or cleared it, while its line was handled: the line is dropped.
        End Try
    End Sub

#Region "QueryProperty"

    Private Function QueryDoubleProperty(name As String) As Double
        Return Double.Parse(QueryProperty(name), Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Function QueryIntegerProperty(name As String) As Integer
        Return Integer.Parse(QueryProperty(name))
    End Function

    Private Function QueryLongProperty(name As String) As Long
        Return Long.Parse(QueryProperty(name))
    End Function

    ''' <summary>
    ''' Reads the field once, and only if it is Nothing rereads it under _syncRoot. A caller racing
    ''' Open or HotSwapped therefore waits for the new engine, and throws if there is still none.
    ''' </summary>
    Private Function QueryProperty(name As String) As String
        Dim mplayerProcess = _mplayerProcess
        If mplayerProcess Is Nothing Then
            SyncLock _syncRoot
                mplayerProcess = _mplayerProcess
                If mplayerProcess Is Nothing Then
                    Throw New InvalidOperationException("Unable to query property because mplayer is not started.")
                End If
            End SyncLock
        End If

        Return mplayerProcess.QueryProperty(name)
    End Function

#End Region

    ''' <summary>
    ''' Without an engine, or when sending fails, the command is logged and dropped, so setters can
    ''' run before Open or after Stop.
    ''' </summary>
    Private Sub SendCommand(command As String)
        If _mplayerProcess Is Nothing Then
            Log.Warn("Unable to send command because mplayer is not started.")
            Return
        End If

        Try
            _mplayerProcess.SendCommand(command)
        Catch ex As Exception
            Log.Warn("Unable to send command: ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Formats with invariant culture so doubles use "." (for example seek 12.5 2).
    ''' </summary>
    Private Sub SendCommand(commandFormat As String, arg As Object)
        SendCommand(String.Format(Globalization.CultureInfo.InvariantCulture, commandFormat, arg))
    End Sub

    ''' <summary>
    ''' Takes an object so that it can be passed to Utils.SetTimeout as the callback.
    ''' </summary>
    Private Sub SendQueryCacheCommand(state As Object)
        SendCommand("pausing_keep_force get_property cache_fill")
    End Sub

    ''' <summary>
    ''' Turns the position (percent from the top of the frame) into a margin from the bottom in ASS
    ''' units of height ASS_PLAYRESY. With full bounds, position 90 and a height H, the margin is
    ''' 0.1*H, so H = 1000 gives 100.
    ''' </summary>
    Private Function CalculateSubtitleMarginV() As Integer
        Dim subtitleAssReferenceY As Integer = PlayerCoreUtils.ASS_PLAYRESY
        Return _
            CInt(
                (1 - GetSubtitlePositionInBounds(_config.SubtitleSettings.Position)/100)*subtitleAssReferenceY)
    End Function

    ''' <summary>
    ''' Builds ass_force_styles from the subtitle settings, the vertical margin and the horizontal
    ''' scale, doubling backslashes for the command parser. A command identical to the last one sent
    ''' is skipped.
    ''' </summary>
    Private Sub SetForceStyles()
        Dim command As String = String.Format(Globalization.CultureInfo.InvariantCulture, "pausing_keep_force set_property ass_force_styles ""{0},ScaleX={1}""",
                                              PlayerCoreUtils.MakeAssForceStyles(_config.SubtitleSettings,
                                                                                 CalculateSubtitleMarginV()) _
                                                                   .Replace("\", "\\"), GetSubtitleARCompensationScaleX())
        If String.Equals(_lastForceStyleCommand, command) Then
            Return
        End If
        _lastForceStyleCommand = command

        SendCommand(command)
    End Sub

    Private Sub UpdateSubtitleAlignment()
        SendCommand("pausing_keep set_property sub_alignment {0}",
                    _config.SubtitleSettings.GetAlignmentValue)
    End Sub

    ''' <summary>
    ''' Returns 1 for gl outputs or a window with zero width or height. Otherwise it is (pixel
    ''' aspect / display aspect) * DisplayAspectRatioWithBlackBorders / window aspect. For example,
    ''' 720x576 at 16/9 in a 1280x720 window gives 1.25/1.7778/1.7778 = 0.396.
    ''' </summary>
    Private Function GetSubtitleARCompensationScaleX() As Double
        If _config.VideoOutputDevice.StartsWith("gl") Then
            Return 1
        End If
        If _ownerWindow.Width = 0 OrElse _ownerWindow.Height = 0 Then
            Return 1
        End If
        Dim nVideoARCompensationScaleX As Double
        If EnsureVideoOriginalSizeValues() Then
            nVideoARCompensationScaleX = _videoOrgWidth/_videoOrgHeight/DisplayAspectRatio
        Else
            nVideoARCompensationScaleX = 1
        End If

        Return _
            nVideoARCompensationScaleX*DisplayAspectRatioWithBlackBorders/
            (_ownerWindow.Width/_ownerWindow.Height)
    End Function

    ''' <summary>
    ''' Applies only in Playing, Paused or Buffering with an engine present. Errors are logged and
    ''' dropped, so they do not reach the resize or settings event that called it.
    ''' </summary>
    Private Sub TrySetForceStyles()
        If State = PlayerState.Playing OrElse
           State = PlayerState.Paused OrElse State = PlayerState.Buffering Then
            Try
                If _mplayerProcess IsNot Nothing Then
                    SetForceStyles()
                    SendSubScaleCommand(_config.SubtitleSettings.Size)
                End If
            Catch ex As Exception
                Log.Warn("Error in TrySetForceStyles: ", ex)
                'Ignore
            End Try
        End If
    End Sub

    Private Sub _ownerWindow_Resize(sender As Object, e As EventArgs) _
        Handles _ownerWindow.Resize
        _ownerWindowSize = _ownerWindow.Size

        TrySetForceStyles()
    End Sub

    ''' <summary>
    ''' Drops the engine before the state change, so StateChanged handlers already see no engine.
    ''' </summary>
    Public Sub [Stop]() Implements IPlayerCore.Stop
        DisposeMPlayerProcess()
        SetState(PlayerState.Closed)
    End Sub

    Private Sub _subtitleSettings_PropertyChanged(sender As Object, e As EventArgs) _
        Handles _subtitleSettings.PropertyChanged
        TrySetForceStyles()
    End Sub

    Public ReadOnly Property SubtitleSettings As ISubtitleSettings Implements IPlayerCore.SubtitleSettings
        Get
            Return _config.SubtitleSettings
        End Get
    End Property

    Public ReadOnly Property AdvancedSettings As Object _
        Implements IPlayerCore.AdvancedSettings
        Get
            Return _config
        End Get
    End Property

    ''' <summary>
    ''' Asks the engine to hot-swap under _syncRoot. HotSwapping can cancel the swap, and HotSwapped
    ''' installs the new engine.
    ''' </summary>
    Public Sub Restart() Implements IPlayerCore.Restart
        SyncLock _syncRoot
            If _mplayerProcess IsNot Nothing Then
                _mplayerProcess.DoHotSwap()
            End If
        End SyncLock
    End Sub

    Public Sub TakeScreenShot(outputFileName As String) Implements IPlayerCore.TakeScreenShot
        ' The path is quoted, and its backslashes are doubled for the command parser.
        SendCommand("pausing_keep screenshot2 0 ""{0}""", outputFileName.Replace("\", "\\"))
    End Sub


    ''' <summary>
    ''' Rejects undefined values. A change is stored in the configuration, and the engine is then
    ''' restarted through Restart.
    ''' </summary>
    Public Property RotateFlipMode As Common.RotateFlipMode Implements IPlayerCore.RotateFlipMode
        Get
            Return _config.RotateFlipMode
        End Get
        Set(value As Common.RotateFlipMode)
            If Not [Enum].IsDefined(GetType (Common.RotateFlipMode), value) Then
                Throw New ArgumentException("Invalid RotateFlipMode.", "value")
            End If

            If value = _config.RotateFlipMode Then
                Return
            End If

            _config.RotateFlipMode = value

            Restart()
        End Set
    End Property
End Class
