''' <summary>
''' Members have implicit values from 0 upward, so inserting or reordering them changes their
''' numbers.
''' </summary>
Public Enum RotateFlipMode
    Normal
    RotateCounterClockwise90Flip
    RotateClockwise90
    RotateCounterClockwise90
    RotateClockwise90Flip
    Rotate180
    FlipHorizontally
    FlipVertically
End Enum

Public Enum PlayerState
    VideoNotOpened
    Opening
    Playing
    Paused
    Stopped
    Buffering
    Disposed

    ' A quick solution. Because we want to prevent use right click
    ' to move 1 second when advertisement is being played.
    OpeningAD
    ''' <summary>
    ''' Together with OpeningAD, this separates advertisement playback from the Opening and
    ''' Playing states.
    ''' </summary>
    PlayingAD

    ' The names the player core, the controller and the front end use for the states above.
    Uninitialized = VideoNotOpened
    Initializing = VideoNotOpened
    Idle = Opening
    Connecting = Opening
    DirectShowPluginConfig = Opening
    IdleFullScreen = OpeningAD
    PlayingFullScreen = PlayingAD
    Closed = Stopped
    Close = Disposed
    ' A state of its own, outside the nine the GUI knows: the core stops at once and never
    ' enters it, so a stopped core is not taken for a stopping one.
    Stopping = PlayingAD + 1
    Ended = Stopped
    Closing = Disposed
    BufferingTimeOut = Buffering
End Enum

Public Enum VideoType
    Normal
    Advertisement

    ' The names the controller and the player core use: a movie opens as a local file, an
    ' advertisement as a network stream.
    [Single] = Normal
    LocalFile = Normal
    NetworkStream = Advertisement
End Enum

''' <summary>
''' Defines vertical alignment for subtitle text.
''' </summary>
Public Enum SubtitleAlignment
    ''' <summary>
    ''' Explicit values: Auto is -1, outside the 0 to 2 range used by Top, Center and Bottom.
    ''' </summary>
    Auto = -1
    Top = 0
    Center = 1
    Bottom = 2
End Enum


Public Enum TrackType
    Audio
    Subtitle
End Enum
