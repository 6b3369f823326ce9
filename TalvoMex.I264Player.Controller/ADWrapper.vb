' Plays an advertisement through the player core. The constructor queues Initialize on the thread
' pool. Initialize prepares a remote receiver fed with the ad stream and an HTTP media host over
' it, then signals a manual-reset event. Play blocks on that event before it opens the host.
' Monitor then polls the core's position each second and raises FullyPlayed once the position
' drops below the last value seen, while PlayProgress is derived from that position and the total
' duration.
Imports System.Threading
Imports TalvoMex.I264Player.Common.Interfaces
Imports TalvoMex.I264Player.Common.Interfaces.Components
Imports TalvoMex.I264Player.Common

Friend Class ADWrapper
    Inherits PlayerComponentBase

    ''' <summary>
    ''' Created unsignalled in the constructor and set by Initialize. The first Play to get past it,
    ''' or Dispose, closes it and clears the field, so later calls don't wait.
    ''' </summary>
    Private _adComponentsInitializeCompleteEvent As EventWaitHandle
    Private _adFullyPlayed As Boolean = False
    Private _adHost As IMediaHost
    Private _adLatestPosition As Double = 0
    Private _monitorRunning As Boolean = False
    Private _adReceiver As IMediaDataReceiver
    Private WithEvents _playerCore As IPlayerCore
    Private ReadOnly _syncRoot As New Object()
    Private _totalDuration As Double = 0

    Public Sub New(playerCore As IPlayerCore)
        _playerCore = playerCore

        _adComponentsInitializeCompleteEvent = New ManualResetEvent(False)
        ThreadPool.QueueUserWorkItem(AddressOf Initialize, _adComponentsInitializeCompleteEvent)
    End Sub

    ''' <summary>
    ''' Setting it to False also clears the last position, which lets the next Play start a new
    ''' monitor pass.
    ''' </summary>
    Public Property IsFullyPlayed As Boolean
        Get
            Return _adFullyPlayed
        End Get

        Set(value As Boolean)
            _adFullyPlayed = value

            If Not value Then
                _adLatestPosition = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Retries once a second for as long as reading the core's TotalDuration throws, and keeps the
    ''' first value read without an exception.
    ''' </summary>
    Private Sub RetrieveTotalDuration(state As Object)
        Do
            Try
                Me._totalDuration = Me._playerCore.TotalDuration
            Catch ex As Exception
                Thread.Sleep(1000)
                Continue Do
            End Try

            Exit Do
        Loop
    End Sub

    Public ReadOnly Property PlayProgress As Double
        Get
            If Me.IsFullyPlayed Then
                Return 1
            End If

            If _totalDuration = 0 Then
                Return 0
            End If

            ' For example, a last position of 15 over a duration of 30 gives 0.5. The zero check
            ' above avoids dividing by zero while the duration is unknown.
            Return _adLatestPosition / _totalDuration
        End Get
    End Property

    Public Sub Play()
        If _adComponentsInitializeCompleteEvent IsNot Nothing Then
            SyncLock _syncRoot
                ' Checked again under the lock so that only one caller waits on and closes the
                ' event. A caller that lost the race finds the field already cleared.
                If _adComponentsInitializeCompleteEvent IsNot Nothing Then
                    _adComponentsInitializeCompleteEvent.WaitOne()
                    _adComponentsInitializeCompleteEvent.Close()
                    _adComponentsInitializeCompleteEvent = Nothing
                End If
            End SyncLock
        End If

        If _playerCore.State = PlayerState.Closing Then
            Return
        End If

        If _playerCore.State = PlayerState.Stopping Then
            Return
        End If

        _playerCore.Open(_adHost, VideoType.Advertisement)

        SyncLock _syncRoot
            ' A monitor starts only when none is running and the ad hasn't advanced yet. Once
            ' IsFullyPlayed is reset to False, the position is zero again and a new pass can
            ' start.
            If Not _monitorRunning AndAlso Not _adFullyPlayed AndAlso _adLatestPosition = 0 Then
                _monitorRunning = True
                ThreadPool.QueueUserWorkItem(AddressOf Monitor)
            End If
        End SyncLock
    End Sub

    Private _disposedValue As Boolean = False

    Protected Overrides Sub Dispose(disposing As Boolean)
        If Not _disposedValue Then
            If disposing Then
                SyncLock _syncRoot
                    If _adComponentsInitializeCompleteEvent IsNot Nothing Then
                        _adComponentsInitializeCompleteEvent.Close()
                        _adComponentsInitializeCompleteEvent = Nothing
                    End If
                End SyncLock

                ' Dispose other managed objects.
                Log.Info("Disposing _adHost")
                If _adHost IsNot Nothing Then
                    _adHost.Dispose()
                    _adHost = Nothing
                End If

                Log.Info("Disposing _adReceiver")
                If _adReceiver IsNot Nothing Then
                    _adReceiver.Dispose()
                    _adReceiver = Nothing
                End If
            End If
        End If
        _disposedValue = True

        MyBase.Dispose(disposing)
    End Sub

    Private Sub Initialize(state As Object)
        Dim autoEvent = TryCast(state, EventWaitHandle)

        Try
            Services.ServiceHost.Run()

            _adReceiver = Remoting.RemotePlayerComponentFactory.CreateComponent(Of IMediaDataReceiver, MediaReceiver.StreamMediaReceiver)()
            ' The receiver is initialized through a remotely created ADInitializer, which hands it
            ' the advertisement stream.
            Using invoker = Remoting.RemotePlayerComponentFactory.CreateComponent(Of IRemoteInvoker, ADInitializer)()
                invoker.Invoke(_adReceiver)
            End Using


            ' Reads the first and the last block into a scratch buffer. With a FileLength of 2500
            ' and a BlockSize of 1000, the last index is Ceiling(2.5) - 1 = 2.
            Dim buffer As [Byte]() = New [Byte](_adReceiver.BlockSize - 1) {}
            _adReceiver.ReadBlock(0, buffer, 0)
            _adReceiver.ReadBlock(CInt(Math.Ceiling(CDbl(_adReceiver.FileLength) / _adReceiver.BlockSize) - 1), buffer, 0)

            _adHost = Remoting.RemotePlayerComponentFactory.CreateComponent(Of IMediaHost, MediaHost.HttpMediaHost)()
            _adHost.SetReceiver(_adReceiver)
        Finally
            ' This is signalled after the host has its receiver, or after setup has failed.
            Try
                ' Dispose may already have closed the event, in which case Set throws
                ' ObjectDisposedException, and that exception is ignored.
                autoEvent.[Set]()
            Catch disposedEx As ObjectDisposedException
            End Try
        End Try
    End Sub

    Private Sub Monitor(state As Object)
        ' Runs until the position goes backwards. A closing core or a failed position read just
        ' skips to the next second.
        While True
            Thread.Sleep(1000)

            If _playerCore.State = PlayerState.Closing Then
                Continue While
            End If

            Dim position = 0R
            Try
                position = Me._playerCore.Position
            Catch ex As Exception
                Continue While
            End Try

            ' A position lower than the last one is taken as the ad having wrapped back to its
            ' start. That marks the ad fully played and ends this monitor pass.
            If position < Me._adLatestPosition Then
                Me._adFullyPlayed = True
                _monitorRunning = False
                RaiseEvent FullyPlayed(Me, EventArgs.Empty)
                Exit While
            Else
                Me._adLatestPosition = position
            End If
        End While
    End Sub

    Private Sub _playerCore_StateChanged(sender As Object, e As PlayerStateChangedEventArgs) Handles _playerCore.StateChanged
        If e.NewState = PlayerState.Stopping Then
            ' Reads the duration on stopping if it hasn't been read yet. An
            ' InvalidOperationException leaves it at its current value.
            If _totalDuration <= 0 Then
                ' A core that has already closed its engine can't tell the duration any more.
                Try
                    _totalDuration = _playerCore.TotalDuration
                Catch ex As InvalidOperationException
                End Try
            End If
        End If
    End Sub

    Public Event FullyPlayed As EventHandler
End Class
