' Counts down a trial time budget only while the player core is Playing, and raises
' TimeLimitExceeded when the budget runs out. StateChanged events and the Enabled setter start and
' stop a one-shot System.Threading.Timer. Each stop subtracts the wall-clock time since the last
' start from the remaining budget. _syncRoot serializes start, stop and expiry, and raising the
' event clears the enabled flag.
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Interfaces.Components
Imports System.Threading

Public Class TrialModeTimer
    Inherits LoggableClass
    Implements IDisposable

#Region " Members "

    Private WithEvents _playerCore As IPlayerCore
    ''' <summary>
    ''' Created with an infinite due time, so it never fires until StartTimer arms it with Change.
    ''' </summary>
    Private _timer As New Timer(AddressOf TimerCallback)
    Private disposedValue As Boolean = False
    ''' <summary>
    ''' DateTime.MinValue means the timer is not running; any other value is the start time of the
    ''' current run.
    ''' </summary>
    Private _lastStarted As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Reduced by each run's length in StopTimer, and set to zero when the timer fires.
    ''' </summary>
    Private _timeRemaining As TimeSpan
    Private _enabled As Boolean
    Private _syncRoot As New Object

#End Region

#Region " Events "

    Public Event TimeLimitExceeded As EventHandler

#End Region

#Region " Properties "

    Public Property Enabled() As Boolean
        Get
            Return _enabled
        End Get
        Set(ByVal value As Boolean)
            If _enabled = value Then
                Exit Property
            End If

            _enabled = value
            ' Starts only if already Playing; otherwise StateChanged starts it later. Disabling
            ' stops the timer and deducts the elapsed time.
            If value AndAlso _playerCore.State = PlayerState.Playing Then
                StartTimer()
            Else
                StopTimer()
            End If
        End Set
    End Property

#End Region

#Region " Constructors "

    Public Sub New(ByVal playerCore As IPlayerCore, ByVal timeLimit As TimeSpan)
        If playerCore Is Nothing Then
            Throw New ArgumentNullException("playerCore", "playerCore is null.")
        End If
        _timeRemaining = timeLimit
        _playerCore = playerCore
        Log.InfoFormat("TrialModeTimer is created, timeLimit={0}", timeLimit)
    End Sub

#End Region

#Region " Private methods "

    Private Sub OnTimeLimitExceeded()
        Log.Debug("OnTimeLimitExceeded")
        If _timer Is Nothing Then
            Exit Sub
        End If
        SyncLock _syncRoot
            If disposedValue Then
                Exit Sub
            End If
            ' The flag is cleared before raising, so a second expiry path that reaches here exits.
            ' Handlers run while _syncRoot is held.
            If Not Enabled Then
                Exit Sub
            End If
            _enabled = False
            RaiseEvent TimeLimitExceeded(Me, EventArgs.Empty)
        End SyncLock
    End Sub

    Private Sub TimerCallback(ByVal state As Object)
        ' Runs on a thread-pool thread; firing means the whole budget is used.
        _timeRemaining = TimeSpan.Zero
        OnTimeLimitExceeded()
    End Sub

    Private Sub StartTimer()
        Log.Debug("StartTimer")
        SyncLock _syncRoot
            If disposedValue Then
                Exit Sub
            End If
            ' A repeated start must not re-arm or move the start stamp, which would lose the time
            ' already elapsed.
            If _lastStarted <> DateTime.MinValue Then
                Exit Sub
            End If
            ' No budget left, so expiry is raised at once instead of arming the timer.
            If _timeRemaining <= TimeSpan.Zero Then
                OnTimeLimitExceeded()
                Exit Sub
            End If
            ' The due time is the remaining budget; a -1 ms period stops it from repeating.
            _timer.Change(_timeRemaining, TimeSpan.FromMilliseconds(-1))
            _lastStarted = DateTime.Now
        End SyncLock
    End Sub

    Private Sub StopTimer()
        Log.Debug("StopTimer")
        SyncLock _syncRoot
            If disposedValue Then
                Exit Sub
            End If
            If _lastStarted = DateTime.MinValue Then
                Exit Sub
            End If
            _timer.Change(-1, -1)
            ' Example: with 10 minutes remaining, a stop 4 minutes after the start leaves 6
            ' minutes, and the next start arms the timer for 6 minutes.
            _timeRemaining -= DateTime.Now - _lastStarted
            _lastStarted = DateTime.MinValue
            ' A run can use up the budget before the callback runs, so expiry is also checked
            ' here.
            If _timeRemaining <= TimeSpan.Zero Then
                OnTimeLimitExceeded()
            End If
        End SyncLock
    End Sub

#End Region

#Region " Event handlers "

    Private Sub _playerCore_StateChanged(ByVal sender As Object, ByVal e As PlayerStateChangedEventArgs) Handles _playerCore.StateChanged
        If Not _enabled Then
            Exit Sub
        End If

        ' Entering Playing starts the timer and leaving Playing stops it; changes between other
        ' states are ignored.
        If e.NewState = PlayerState.Playing Then
            StartTimer()
        ElseIf e.OldState = PlayerState.Playing Then
            StopTimer()
        End If
    End Sub

#End Region

#Region " IDisposable Support "

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        Log.Debug("Dispose")
        If Not Me.disposedValue Then
            If disposing Then
                _enabled = False
                _playerCore = Nothing
                If _timer IsNot Nothing Then
                    _timer.Dispose()
                    _timer = Nothing
                End If
            End If
        End If
        ' Set even when disposing is False, so later start, stop and expiry calls exit early.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
