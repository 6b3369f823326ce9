Imports TalvoMex.I264Player.Common.Interfaces

''' <summary>
'''远程反序列化播放列表项
''' </summary>
''' <remarks></remarks>
Public Class RemotePlayListItemDeserializer
	Implements IRemoteFunction

	Public Function Invoke(ByVal state As Object) As Object Implements IRemoteFunction.Invoke
		Return PlayListItemSerializer.Deserialize(CStr(state))
       End Function

       Private disposedValue As Boolean = False

       Protected Overridable Sub Dispose(ByVal disposing As Boolean)
           If Not Me.disposedValue Then
               If disposing Then

               End If
           End If
           Me.disposedValue = True
       End Sub

       Public Sub Dispose() Implements IDisposable.Dispose
           Dispose(True)
           GC.SuppressFinalize(Me)
       End Sub

   End Class
