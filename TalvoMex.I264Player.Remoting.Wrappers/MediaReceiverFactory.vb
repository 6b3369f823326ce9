Imports TalvoMex.I264Player.Common.Interfaces
Imports TalvoMex.I264Player.Common.Interfaces.Components

Namespace Global.TalvoMex.I264Player.Remoting

    ' ----------------------------------------------------------------------------
    ' Makes the named media data receiver and initializes it with initData. It is serialized to the
    ' service host by RemotePlayerComponentFactory.CreateRemoteComponentByFactory and runs there, so
    ' initData must be serializable.
    ' ----------------------------------------------------------------------------
    <Serializable()>
    Public Class MediaReceiverFactory
        Implements IFactory(Of IMediaDataReceiver)

        Private ReadOnly _receiverTypeName As String
        Private ReadOnly _initData As Object

        Public Sub New(receiverTypeName As String, initData As Object)
            _receiverTypeName = receiverTypeName
            _initData = initData
        End Sub

        Public Function CreateObject() As IMediaDataReceiver Implements IFactory(Of IMediaDataReceiver).CreateObject
            Dim receiver As IMediaDataReceiver = CType(Activator.CreateInstance(Type.GetType(_receiverTypeName, True)), IMediaDataReceiver)
            receiver.Initialize(_initData)
            Return receiver
        End Function
    End Class

End Namespace
