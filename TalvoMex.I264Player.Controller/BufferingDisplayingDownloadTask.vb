' Extends DownloadTask with a player core, so that download progress can also be read as playback
' progress. The base constructor checks the receiver and the item first, and then the core is
' required as well.
Imports TalvoMex.I264Player.Common.Interfaces.Components
Imports TalvoMex.I264Player.Common.Interfaces
Imports TalvoMex.I264Player.Common.Interfaces.Converters

''' <summary>
''' This class wraps <see cref="IMediaDataReceiver" /> object.
''' </summary>
<Serializable> _
Public Class BufferingDisplayingDownloadTask
    Inherits DownloadTask

    Public Sub New(ByVal receiver As IMediaDataReceiver, ByVal item As IControllerPlayListItem, ByVal playerCore As IPlayerCore)
        MyBase.New(receiver, item)

        ' Checked after MyBase.New, so a null receiver or item is reported before a null core.
        If playerCore Is Nothing Then
            Throw New ArgumentNullException("playerCore", "playerCore is nothing.")
        End If

        Me._playerCore = playerCore
    End Sub

    Private WithEvents _playerCore As IPlayerCore

    Public ReadOnly Property BufferProgress As Double
        Get
            ' Playback position as a fraction of the total duration, e.g. 30 / 120 = 0.25.
            Return _playerCore.Position / _playerCore.TotalDuration
        End Get
    End Property
End Class
