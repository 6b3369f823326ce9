' Remote invoker that takes an IMediaDataReceiver as its state and initializes it with the
' advertisement stream.
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Interfaces.Components

Public Class ADInitializer
    Inherits RemoteInvokerBase

    Public Overrides Sub Invoke(state As Object)
        Diagnostics.LoggingUtils.Enter(Log, "Invoke")

        Dim receiver = TryCast(state, IMediaDataReceiver)

        receiver.Initialize(AdvertisementData.GetADStream())
    End Sub

End Class
