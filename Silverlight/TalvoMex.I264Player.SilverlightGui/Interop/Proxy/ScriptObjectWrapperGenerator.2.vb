' Wraps an object behind a runtime-generated Castle DynamicProxy of a given interface, through one
' shared instance. WrapObject checks the arguments, and WrapObjectImpl then asks
' ScriptObjectInteropInterfaceTypeGenerator for an interop interface type. If one exists, the
' proxy implements it without a target, and a ScriptObjectInteropInterfaceInterceptor holding the
' original interface and object handles its calls. Otherwise the proxy implements the interface
' itself and forwards each call to the object. Both paths share options that the private
' constructor sets up to add ScriptableTypeAttribute to the generated proxy types.
Imports Castle.DynamicProxy
Imports System.Windows.Browser

Namespace Interop.Proxy
    Friend NotInheritable Class ScriptObjectWrapperGenerator
        ''' <summary>
        ''' Created once when the type initializes and returned by Instance; because the constructor
        ''' is private, no other instance can be made.
        ''' </summary>
        Private Shared ReadOnly _instance As New ScriptObjectWrapperGenerator()
        Private _proxyGenerator As New ProxyGenerator
        Private _options As New ProxyGenerationOptions()


        ''' <summary>
        ''' Wraps object into a interface proxy. The interface members must conform to the serialization
        ''' convention (see attributes).
        ''' </summary>
        Public Function WrapObject(ByVal interfaceType As Type, ByVal obj As Object) As Object
            If interfaceType Is Nothing Then
                Throw New ArgumentNullException("interfaceType", "interfaceType is nothing.")
            End If
            If obj Is Nothing Then
                Throw New ArgumentNullException("obj", "obj is nothing.")
            End If

            If Not interfaceType.IsInterface Then
                Throw New ArgumentException("interfaceType must be a interface.", "interfaceType")
            End If

            ' The object must already implement the interface, so the forwarding proxy built below
            ' can always cast its target to it.
            If Not interfaceType.IsInstanceOfType(obj) Then
                Throw New ArgumentException("obj must implement interfaceType.", "obj")
            End If

            Return WrapObjectImpl(interfaceType, obj)
        End Function

        Private Function WrapObjectImpl(ByVal interfaceType As Type, ByVal obj As Object) As Object
            ' Objects that already implement IScriptObjectInteropInterface are rejected as already
            ' wrapped.
            If TypeOf obj Is IScriptObjectInteropInterface Then
                Throw New ArgumentException("obj is already wrapped.", "obj")
            End If

            Dim interopInterfaceType = ScriptObjectInteropInterfaceTypeGenerator.Instance.GetInteropInterfaceType(interfaceType)

            If interopInterfaceType IsNot Nothing Then
                Return _proxyGenerator.CreateInterfaceProxyWithoutTarget(interopInterfaceType, _options, New ScriptObjectInteropInterfaceInterceptor(interfaceType, obj))
            Else
                ' With an empty interceptor array, the proxy only forwards each call to obj and
                ' carries the attribute added through the options.
                Return _proxyGenerator.CreateInterfaceProxyWithTargetInterface(interfaceType, obj, _options, New IInterceptor() {})
            End If
        End Function

        Public Shared ReadOnly Property Instance() As ScriptObjectWrapperGenerator
            Get
                Return _instance
            End Get
        End Property

        Private Sub New()
            ' Every proxy created with these options gets ScriptableTypeAttribute.
            _options.AdditionalAttributes.Add(AttributeUtil.CreateBuilder(Of ScriptableTypeAttribute)())
        End Sub

    End Class
End Namespace
