Imports TalvoMex.I264Player.Common.Interfaces


' Represents an object that captures a remote invoker object and passes remote method calls.
' ----------------------------------------------------------------------------
Friend Class RemoteInvokerWrapper

    Inherits WrapperBase(Of IRemoteInvoker)
    Implements IRemoteInvoker

#Region "Constructors"
    ' ============================================================================================================
    '   Constructor
    ' ============================================================================================================

    ' Creates a new instance of RemoteInvokerWrapper.
    ' ------------------------------------------------------------------------------------------------------------
    Public Sub New(actualObject As IRemoteInvoker)
        ' This is the same pass-through as for remote functions, but without a return value.
        ' There are no events to unsubscribe, so the base class's Dispose covers all cleanup.
        MyBase.New(actualObject)
    End Sub
#End Region

#Region "IRemoteInvoker implementation"
    ' ============================================================================================================
    '   IRemoteInvoker implementation
    ' ============================================================================================================

    ' Invokes a remote function in the player's UI (hosting) thread.
    ' ------------------------------------------------------------------------------------------------------------
    Public Sub Invoke(state As Object) Implements IRemoteInvoker.Invoke
        ' Exceptions from the wrapped invoker, including RemotingException, reach the caller
        ' unchanged.
        Me.ActualObject.Invoke(state)
    End Sub

#End Region
End Class
