Imports System.Windows.Browser
Imports TalvoMex.I264Player.SilverlightGui.Interop.Proxy
Imports System

Namespace Interop
Public Module Extensions
    ''' <summary>
    ''' Wraps a script object in a generated proxy. This overload also rejects a type that is not an
    ''' interface.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Function [As](Of TInterface As Class)(ByVal this As ScriptObject) As TInterface
        If this Is Nothing Then
            Throw New ArgumentNullException("this", "this is nothing.")
        End If

        Check.Interface(Of TInterface)()

        Return ScriptObjectProxyGenerator.Instance.GetProxy(Of TInterface)(this)
    End Function
    ''' <summary>
    ''' Unlike the generic overload, this one checks only for Nothing and skips Check.Interface, so
    ''' whatever Type is passed goes straight to the generator.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Function [As](ByVal this As ScriptObject, ByVal TInterface As Type) As Object
        ' The type is checked before the script object, so when both are Nothing the exception
        ' names TInterface.
        If TInterface Is Nothing Then
            Throw New ArgumentNullException("TInterface", "TInterface is nothing.")
        End If
        If this Is Nothing Then
            Throw New ArgumentNullException("this", "this is nothing.")
        End If

        ' Both overloads hand their work to the same shared ScriptObjectProxyGenerator.Instance.
        Return ScriptObjectProxyGenerator.Instance.GetProxy(TInterface, this)
    End Function
End Module
End Namespace
