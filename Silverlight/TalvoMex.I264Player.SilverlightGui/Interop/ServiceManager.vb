' Connects the Silverlight side to host services over the browser bridge. Initialize publishes the
' single private instance to script under the IServiceConsumer interface name. The host then hands
' over its IHostServiceProvider once, either as a ScriptObject or through the interface, which
' raises ServiceProviderReady. After that, GetService(Of T) fetches a service by interface name,
' wraps it when the interface carries HasLocalImplementationAttribute, and caches it per type.
Imports TalvoMex.I264Player.Silverlight.InteropContracts
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Structures
Imports System
Imports System.Diagnostics
Imports System.Windows.Browser
Imports System.ComponentModel.Composition

Namespace Interop
''' <summary>
''' ServiceManager
''' </summary>
<ScriptableType>
Public Class ServiceManager
    Implements TalvoMex.I264Player.Silverlight.InteropContracts.Silverlight.IServiceConsumer
    ''' <summary>
    ''' This is shared and stays Nothing until a provider is set, and IsProviderReady reads it.
    ''' </summary>
    Private Shared _serviceProvider As IHostServiceProvider

    Public Sub _SetServiceProvider(provider As Silverlight.InteropContracts.Host.IHostServiceProvider)
        ' The provider can be set only once, and a second call throws.
        If IsProviderReady() Then
            Throw New InvalidOperationException("Provider is already set.")
        End If
        _serviceProvider = provider

        ' The event is shared, so the sender is Nothing.
        RaiseEvent ServiceProviderReady(Nothing, EventArgs.Empty)
    End Sub
    Private Sub IServiceConsumer_SetServiceProvider(provider As Silverlight.InteropContracts.Host.IHostServiceProvider) Implements TalvoMex.I264Player.Silverlight.InteropContracts.Silverlight.IServiceConsumer.SetServiceProvider
        Me._SetServiceProvider(provider)
    End Sub
    Public Sub SetServiceProvider(provider As ScriptObject)
        ' As converts the script object into a typed proxy for the interface.
        Me._SetServiceProvider(provider.[As](Of Silverlight.InteropContracts.Host.IHostServiceProvider)())
    End Sub

    Public Shared Sub RegisterService(Of TInterface As Class)(objectInstance As TInterface)
        If objectInstance Is Nothing Then
            Throw New ArgumentNullException("objectInstance", "objectInstance is nothing.")
        End If
        Check.Interface(Of TInterface)()

        ' Objects are registered under the interface's short name, so Initialize exposes the
        ' instance as "IServiceConsumer".
        HtmlPage.RegisterScriptableObject(GetType(TInterface).Name, objectInstance)
    End Sub
    Public Shared Function GetService(Of TInterface As Class)() As TInterface
        Check.Interface(Of TInterface)()

        If Not IsProviderReady() Then
            Throw New InvalidOperationException("Provider is not ready.")
        End If

        ' Only the first call per interface asks the host, and later calls return the cached
        ' object.
        If ServiceCache(Of TInterface).Value Is Nothing Then
            ' The host is queried with the same short interface name that RegisterService uses.
            Dim s = _serviceProvider.GetService(GetType(TInterface).Name).[As](Of TInterface)()
            If GetType(TInterface).GetCustomAttributes(GetType(HasLocalImplementationAttribute), False).Length > 0 Then
                ' A composed IServiceWrapper receives the host proxy and returns the object that
                ' is cached and handed out instead.
                Dim w = CompositionManager.GetExportedValue(Of IServiceWrapper(Of TInterface))()
                s = w.GetWrappedService(s)
                Debug.Assert(s IsNot Nothing, "serviceWrapper returned nothing")
            End If
            ServiceCache(Of TInterface).Value = s
        End If

        Return ServiceCache(Of TInterface).Value
    End Function
    Public Shared Event ServiceProviderReady As EventHandler
    Public Shared ReadOnly Property IsProviderReady() As Boolean
        Get
            Return _serviceProvider IsNot Nothing
        End Get
    End Property
    Public Shared Sub Initialize()
        RegisterService(Of TalvoMex.I264Player.Silverlight.InteropContracts.Silverlight.IServiceConsumer)(_instance)
    End Sub

    Private Sub New()

    End Sub
    Private Shared ReadOnly _instance As New ServiceManager
End Class
End Namespace
