Imports TalvoMex.I264Player.Common.Interfaces


' Represents an object that captures a remote function object and passes remote method calls.
' ----------------------------------------------------------------------------
Friend Class RemoteFunctionWrapper

    Inherits WrapperBase(Of IRemoteFunction)
    Implements IRemoteFunction

#Region "Constructors"
    ' ============================================================================================================
    '   Constructor
    ' ============================================================================================================

    ' Creates a new instance of RemoteFunctionWrapper.
    ' ------------------------------------------------------------------------------------------------------------
    Public Sub New(actualObject As IRemoteFunction)
        ' This wrapper only forwards calls. It has no events to unsubscribe, so disposal is
        ' left entirely to the base class.
        MyBase.New(actualObject)
    End Sub
#End Region

#Region "IRemoteFunction implementation"
    ' ============================================================================================================
    '   IRemoteFunction implementation
    ' ============================================================================================================

    ' Invokes a remote function in the player's UI (hosting) thread.
    ' ------------------------------------------------------------------------------------------------------------
    Public Function Invoke(state As Object) As Object Implements IRemoteFunction.Invoke
        ' The result and any exception come straight from the wrapped object; nothing is
        ' caught here. Only the base class's Dispose swallows RemotingException.
        Return Me.ActualObject.Invoke(state)
    End Function

#End Region
End Class
