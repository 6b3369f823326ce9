Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Interfaces.Components

''' <summary>
''' A media host for a URL that is played directly. It only keeps the URL and accepts no data
''' receiver.
''' </summary>
Public Class ExternalUrlMediaHost
    Inherits PlayerComponentBase
    Implements IMediaHost

    Public Event FetcherBufferFull As EventHandler Implements IMediaHost.FetcherBufferFull

    Private _url As String

    Public Sub New(url As String)
        ' A null or empty URL is rejected here, so Url is never empty.
        If String.IsNullOrEmpty(url) Then
            Throw New ArgumentException("url is nothing or empty.", "url")
        End If
        _url = url
    End Sub

    Public Sub SetReceiver(receiver As TalvoMex.I264Player.Common.Interfaces.Components.IMediaDataReceiver) Implements TalvoMex.I264Player.Common.Interfaces.Components.IMediaHost.SetReceiver
        '' don't simply throw new InvalidOperationExcepton("Media data receiver must be set via an external url media fetchter.")
        '' Because when promoting from a plain player to an ExternalUrlPlayer, the plain player will be releasing and setting receiver.
        '' For external url, these operations should fail silently.
    End Sub

    Public ReadOnly Property Url() As String Implements IMediaHost.Url
        Get
            Return _url
        End Get
    End Property

End Class
