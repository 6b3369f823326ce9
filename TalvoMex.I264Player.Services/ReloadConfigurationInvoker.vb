Imports TalvoMex.I264Player.Common.Interfaces
Imports TalvoMex.I264Player.Common.Configuration

''' <summary>
''' Calls made through a remoting proxy run in the process that owns the object, so the reload
''' happens in that process and not in the caller's.
''' </summary>
Public Class ReloadConfigurationInvoker
    Inherits MarshalByRefObject
    Implements IRemoteInvoker

    ' IDisposable
    Private disposedValue As Boolean    ' To detect redundant calls

#Region " IRemoteInvoker "

    ''' <summary>
    ''' The state argument is ignored.
    ''' </summary>
    Public Sub Invoke(ByVal state As Object) Implements TalvoMex.I264Player.Common.Interfaces.IRemoteInvoker.Invoke
        ConfigurationManager.Reload()
    End Sub

#End Region

#Region " IDisposable Support "

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        ' The object holds no resources, so disposing only sets the flag.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
