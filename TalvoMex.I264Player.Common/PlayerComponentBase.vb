Imports System
Imports System.Reflection
Imports TalvoMex.I264Player.Common.Diagnostics
''' <summary>
''' The base class for all player components.
''' </summary>
''' <remarks>
''' The Dispose(bool) method should be overrided to dispose all resources that the component has acquired.
''' </remarks>
Public MustInherit Class PlayerComponentBase
	Inherits LoggableClass
    Implements IDisposable


#Region "Constructor/Destructor/Dispose"

    ''' <summary>
    ''' Ctor
    ''' </summary>
    Protected Sub New()
        MyBase.New()

        ' The reflection lookup runs only when Info logging is on.
        If Log.IsInfoEnabled Then
            Dim version As String
            ' This is the assembly whose code called this constructor, normally the derived
            ' component's assembly.
            Dim attributes As Object() =  Assembly.GetCallingAssembly.GetCustomAttributes(GetType(AssemblyFileVersionAttribute), False)
            If attributes Is Nothing OrElse attributes.Length <= 0 Then
                version = Assembly.GetCallingAssembly.GetName().Version.ToString()
            Else
                version = CType(attributes(0), AssemblyFileVersionAttribute).Version
            End If

            Log.InfoFormat("Component is instantiating, version: {0}", version)
        End If

    End Sub


    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Log.Info("Component is disposed.")
            End If
        End If
        ' Set on every call, so repeated Dispose calls log "disposed" only once.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in above
        Dispose(True)
        ' Nothing here calls Dispose(False), so the disposed message is logged only through an
        ' explicit Dispose call.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    Private disposedValue As Boolean = False


#End Region

End Class
