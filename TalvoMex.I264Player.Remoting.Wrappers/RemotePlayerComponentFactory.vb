Imports TalvoMex.I264Player.Common.Interfaces
Imports TalvoMex.I264Player.Common.Interfaces.Components
Imports TalvoMex.I264Player.Remoting.Wrappers

Namespace Global.TalvoMex.I264Player.Remoting

    ' ----------------------------------------------------------------------------
    ' Creates player components in the service host and hands them to the caller wrapped, so that
    ' their events are raised in the caller's app domain. The Shared members are the callers' side;
    ' the one instance, published in the service host by RemotingHelper.RegisterServer, makes the
    ' components there and wraps them before they are marshalled.
    ' ----------------------------------------------------------------------------
    Public NotInheritable Class RemotePlayerComponentFactory
        Inherits MarshalByRefObject
        Implements IPlayerComponentFactory

        Friend Sub New()
        End Sub

        ' ============================================================================================================
        '   Callers' side
        ' ============================================================================================================

        ' Creates a TImplementationType in the service host.
        ' ------------------------------------------------------------------------------------------------------------
        Public Shared Function CreateComponent(Of TInterfaceType, TImplementationType As {New, TInterfaceType})() As TInterfaceType
            Return WrapObject(RemotingHelper.GetServer().CreateComponent(Of TInterfaceType, TImplementationType)())
        End Function

        ' Creates an implType in the service host.
        ' ------------------------------------------------------------------------------------------------------------
        Public Shared Function CreateComponent(Of TInterfaceType)(implType As Type) As TInterfaceType
            Return WrapObject(RemotingHelper.GetServer().CreateComponent(Of TInterfaceType)(implType))
        End Function

        ' Hands the (serializable) factory to the service host, which creates the component there.
        ' ------------------------------------------------------------------------------------------------------------
        Public Shared Function CreateRemoteComponentByFactory(Of TInterfaceType)(factory As IFactory(Of TInterfaceType)) As TInterfaceType
            Return WrapObject(RemotingHelper.GetServer().CreateRemoteComponentByFactory(factory))
        End Function

        ' Wraps obj in the wrapper made for T; an object of any other interface is returned as it is.
        ' ------------------------------------------------------------------------------------------------------------
        Public Shared Function WrapObject(Of T)(obj As T) As T
            Dim wrapper As Object
            If GetType(T) Is GetType(IMediaDataReceiver) Then
                wrapper = New MedaReceiverWrapper(CType(CObj(obj), IMediaDataReceiver))
            ElseIf GetType(T) Is GetType(IMediaHost) Then
                wrapper = New MediaHostWrapper(CType(CObj(obj), IMediaHost))
            ElseIf GetType(T) Is GetType(IRemoteInvoker) Then
                wrapper = New RemoteInvokerWrapper(CType(CObj(obj), IRemoteInvoker))
            ElseIf GetType(T) Is GetType(IRemoteFunction) Then
                wrapper = New RemoteFunctionWrapper(CType(CObj(obj), IRemoteFunction))
            Else
                Return obj
            End If
            Return CType(wrapper, T)
        End Function

        ' ============================================================================================================
        '   Service host's side
        ' ============================================================================================================

        Private Function CreateLocalComponent(Of TInterfaceType, TImplementationType As {New, TInterfaceType})() As TInterfaceType _
            Implements IPlayerComponentFactory.CreateComponent
            Return WrapObject(Of TInterfaceType)(New TImplementationType())
        End Function

        Private Function CreateLocalComponent(Of TInterfaceType)(implType As Type) As TInterfaceType _
            Implements IPlayerComponentFactory.CreateComponent
            Return WrapObject(CType(Activator.CreateInstance(implType), TInterfaceType))
        End Function

        Private Function CreateLocalComponentByFactory(Of TInterfaceType)(factory As IFactory(Of TInterfaceType)) As TInterfaceType _
            Implements IPlayerComponentFactory.CreateRemoteComponentByFactory
            Return WrapObject(factory.CreateObject())
        End Function

        ' The published factory lives as long as the service host.
        ' ------------------------------------------------------------------------------------------------------------
        Public Overrides Function InitializeLifetimeService() As Object
            Return Nothing
        End Function
    End Class

End Namespace
