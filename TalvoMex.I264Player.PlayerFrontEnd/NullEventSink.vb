' Implements the player core event sink with empty methods, so it can be passed wherever a sink is
' required and every state, track, font, mouse, buffer, playback and trial notification is
' ignored.
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Silverlight

Class NullEventSink
    Implements IPlayerCoreEventSink
    Public Sub OnStateChanged(oldValue As PlayerState, newValue As PlayerState) Implements IPlayerCoreEventSink.OnStateChanged
    End Sub

    Public Sub OnTrackInfoUpdated(audioTracks As String, subtitleTracks As String, currentAudioTrackId As Integer, currentSubtitleTrackId As Integer) Implements IPlayerCoreEventSink.OnTrackInfoUpdated
    End Sub

    Public Sub OnGotFontList(fontList As String) Implements IPlayerCoreEventSink.OnGotFontList
    End Sub

    Public Sub OnVideoAreaDoubleClick() Implements IPlayerCoreEventSink.OnVideoAreaDoubleClick
    End Sub

    Public Sub OnFullScreenVideoAreaMouseMove() Implements IPlayerCoreEventSink.OnFullScreenVideoAreaMouseMove
    End Sub

    Public Sub UpdateBufferProgress(progress As Double) Implements IPlayerCoreEventSink.UpdateBufferProgress
    End Sub

    ''' <summary>
    ''' Like every other callback here this keeps no state, so one instance can serve any number of
    ''' callers.
    ''' </summary>
    Public Sub UpdatePlayStatus(position As Double, downloadSpeed As Integer, downloadCompleted As Boolean) Implements IPlayerCoreEventSink.UpdatePlayStatus
    End Sub

    Public Sub OnTrialModeTimeLimitExceeded() Implements IPlayerCoreEventSink.OnTrialModeTimeLimitExceeded
    End Sub
End Class
