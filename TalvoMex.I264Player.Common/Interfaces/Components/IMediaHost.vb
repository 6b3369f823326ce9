' A disposable media source, known by its Url, that takes an IMediaDataReceiver and signals when
' its fetcher buffer fills.
Imports TalvoMex.I264Player.Common.Interfaces
Namespace Interfaces.Components
    Public Interface IMediaHost
        Inherits IDisposable

        Event FetcherBufferFull As EventHandler

        ReadOnly Property Url() As String

        Sub SetReceiver(receiver As IMediaDataReceiver)
    End Interface
End Namespace
