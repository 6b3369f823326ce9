' Declares the playback engine that the controller and front end drive. A core takes its owner
' window through Initialize and its media through Open, from an IMediaHost as a normal video or an
' advertisement, optionally at a start position. Play, Pause, TogglePause, Stop and the Position
' setter then control playback, and StateChanged reports each move between PlayerState values. The
' rest covers audio and subtitle track selection, subtitle layout, picture adjustments, rotation,
' full screen and screenshots.
Imports System.Drawing
Imports System.Windows.Forms
Namespace Interfaces.Components
    Public Interface IPlayerCore
        Inherits IDisposable

        ''' <summary>
        ''' Occurs when state of the player changed.
        ''' </summary>
        Event StateChanged As EventHandler(Of PlayerStateChangedEventArgs)

        Property CurrentAudioTrackId() As Integer


        Property CurrentSubtitleTrackId() As Integer

        Property Volume() As Double
        Property SubtitleSize() As Double

        ReadOnly Property TotalDuration() As Double

        ''' <summary>
        ''' PlayerState gives several names to one value, so comparing State with Idle is the same
        ''' as comparing it with Opening or Connecting.
        ''' </summary>
        ReadOnly Property State() As PlayerState

        Property Position() As Double

        Property Muted() As Boolean

        ReadOnly Property VideoSize() As Size

        Property Brightness() As Integer

        Property Contrast() As Integer

        Property Gamma() As Integer

        Property Saturation() As Integer

        ReadOnly Property DisplayAspectRatio() As Double

        ReadOnly Property DisplayAspectRatioWithBlackBorders() As Double

        Sub Restart()

        Sub ForcePlay()

        Property SubtitlePosition() As Integer


        Property SubtitleCalculationBounds() As RectangleF


        ''' <summary>
        ''' SubtitleAlignment.Auto is -1, below the Top, Center and Bottom values 0 to 2.
        ''' </summary>
        Property SubtitleAlignment() As SubtitleAlignment

        ReadOnly Property SubtitleSettings() As ISubtitleSettings

        ReadOnly Property AdvancedSettings() As Object

        Sub Open(host As IMediaHost, type As VideoType)

        Sub Open(host As IMediaHost, type As VideoType, startPosition As Double)

        Sub Play()

        Sub Pause()

        Sub [Stop]()

        Sub TogglePause()

        Function GetAudioInfos() As TrackInfo()

        Sub IncreaseSubtitleSize()

        Sub DecreaseSubtitleSize()
        Function GetSubtitleInfos() As TrackInfo()

        Sub ToggleMute()

        Sub Initialize(ownerWindow As Control)

        Sub ToggleFullScreen()

        Sub TakeScreenShot(outputFileName As String)

        Property RotateFlipMode() As RotateFlipMode
    End Interface
End Namespace
