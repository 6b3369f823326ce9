' Abstract base for remote invokers: subclasses implement Invoke, and disposal follows the
' standard pattern with a single flag.
Imports System
Imports TalvoMex.I264Player.Common.Interfaces
Public MustInherit Class RemoteInvokerBase
    Inherits LoggableClass
    Implements IRemoteInvoker, IDisposable


#Region "Implements IRemoteInvoker"

    Public MustOverride Sub Invoke(ByVal state As Object) Implements IRemoteInvoker.Invoke

#End Region

#Region "Constructor/Destructor/Dispose"

    Protected Sub New()
        MyBase.New()

    End Sub

    ''' <summary>
    ''' The base releases nothing; overrides should free their own resources and then call this so
    ''' disposedValue is set.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in above
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    Private disposedValue As Boolean = False


#End Region

End Class
