Imports System
Imports System.Runtime.InteropServices.Automation

Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Interfaces
Imports TalvoMex.I264Player.Silverlight.Hosting
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Structures
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Silverlight

Namespace Host

    Public Interface IPlayerCore
        ''' <summary>
        ''' Takes the engine from the controller and starts the status updates sent to the sink.
        ''' </summary>
        Sub Initialize(ByVal services As IPlayerController)

        ''' <summary>
        ''' Notifies ClosingObservable, stops playback, disposes the engine and exits the application.
        ''' </summary>
        Sub Shutdown()

        ' The margins are specified relative to the video area (do not including the 2 borders). 
        Sub SetVideoAreaMargin(ByVal left As Int32, ByVal top As Int32, ByVal right As Int32, ByVal bottom As Int32)

        ''' <summary>
        ''' Results such as the font list and track info arrive only through this sink, so set it
        ''' before calling GetFontListAsync or PlayUrl.
        ''' </summary>
        Sub SetEventSink(ByVal sink As IPlayerCoreEventSink)


        Sub TogglePlayPause()

        Sub Pause()

        ''' <summary>
        ''' We don't use TimeSpan here because JavaScript doesn't support it.
        ''' </summary>
        Property Position() As Double

        ReadOnly Property TotalDuration() As Double

        ReadOnly Property State() As PlayerState

        Property Volume() As Double
        Property IsMuted() As Boolean

        Sub ToggleMute()



        Function GetBufferProgress() As Double

        ''' <summary>
        ''' An Int32, like the downloadSpeed passed to UpdatePlayStatus.
        ''' </summary>
        Function GetDownloadSpeed() As Int32

        ReadOnly Property IsDownloadCompleted() As Boolean

        ''' <summary>
        ''' Track lists cross the bridge as JSON strings. OnTrackInfoUpdated delivers them to the
        ''' sink as strings too.
        ''' </summary>
        Function GetJsonSerializedAudioTrackInfoList() As String


        Function GetJsonSerializedSubtitleTrackInfoList() As String

        Property CurrentAudioTrackId() As Int32


        Property CurrentSubtitleTrackId() As Int32


        ReadOnly Property SubtitleSettings() As ISubtitleSettings


        ''' <summary>
        ''' Returns nothing. The list is delivered later to the sink's OnGotFontList as a String.
        ''' </summary>
        Sub GetFontListAsync()

        Sub PlayUrl(ByVal url As String)

        ''' <summary>
        ''' startPosition is a Double, like Position. The one-argument overload leaves the start
        ''' point to the host.
        ''' </summary>
        Sub PlayUrl(ByVal url As String, ByVal startPosition As Double)

        Function GetDisplayNameForUrlAsync(ByVal url As String) As IObservable(Of String)

        Sub [Stop]()



        Sub RestartProcess()

        ' TakeScreenshot will create the specified output file directory if necessary. 
        Sub TakeScreenshot(ByVal outputFileName As String)

        Property ForceHideVideoArea() As Boolean

        Property RotateFlipMode() As RotateFlipMode

        ReadOnly Property VideoSize() As Size


        ' The observable will emit nothing when the player core is closing.
        ReadOnly Property ClosingObservable() As IObservable(Of Object)


        ReadOnly Property IsInTrialMode() As Boolean

        ' Video settings
        Property AspectRatio() As Double
        ''' <summary>
        ''' The picture settings are Int32. Only AspectRatio is a Double, for example 16/9, which is
        ''' about 1.778.
        ''' </summary>
        Property Brightness() As Int32
        Property Contrast() As Int32
        Property Gamma() As Int32
        Property Saturation() As Int32
        ''' <summary>
        ''' Further settings are reached late-bound through the dispatch wrapper, with no
        ''' compile-time checks.
        ''' </summary>
        ReadOnly Property AdvancedSettings() As IComDispatchWrapper
    End Interface

End Namespace
