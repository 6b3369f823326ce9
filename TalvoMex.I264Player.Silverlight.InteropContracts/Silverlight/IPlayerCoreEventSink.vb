Imports System
Imports System.Linq
Imports System.Runtime.InteropServices.Automation

Imports TalvoMex.I264Player.Common

Namespace Silverlight

    ' IPlayerCoreEventSink will be implemented by the UI side. It receives the callback from the player core.
    Public Interface IPlayerCoreEventSink
        'update player ui visible, if current state is full screen and mouse moved in full screen video area.
        Sub OnFullScreenVideoAreaMouseMove()
        ' BufferProgress 是经常变化的，所以不使用 OnBufferProgressChanged，可能以后要用属性。

        Sub OnStateChanged(ByVal oldValue As PlayerState, ByVal newValue As PlayerState)


        ''' <summary>
        ''' The track lists use the same JSON strings as the IPlayerCore getters. The current ids
        ''' come with them, so the UI needs no extra call.
        ''' </summary>
        Sub OnTrackInfoUpdated( _
                    ByVal audioTracks As String, _
                    ByVal subtitleTracks As String, _
                    ByVal currentAudioTrackId As Int32, _
                    ByVal currentSubtitleTrackId As Int32 _
                    )


        Sub OnGotFontList(ByVal fontList As String)

        Sub OnVideoAreaDoubleClick()

        ''' <summary>
        ''' Position, speed and completion arrive in one call, so the UI updates them from a single
        ''' snapshot.
        ''' </summary>
        Sub UpdatePlayStatus(ByVal position As Double, ByVal downloadSpeed As Int32, ByVal downloadCompleted As Boolean)

        Sub UpdateBufferProgress(ByVal progress As Double)

        ''' <summary>
        ''' The UI can check IPlayerCore.IsInTrialMode to know whether this callback can occur.
        ''' </summary>
        Sub OnTrialModeTimeLimitExceeded()

    End Interface


End Namespace
