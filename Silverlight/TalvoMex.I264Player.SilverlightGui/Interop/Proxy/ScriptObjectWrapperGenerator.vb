' Lets typed .NET interfaces and browser script objects call each other through Castle
' DynamicProxy interceptors. ScriptObjectInterceptor forwards interface calls by method name to a
' ScriptObject: it converts arguments with MarshalUtils.FixOutboundValue and the script result
' with FixInboundValue. ScriptObjectInteropInterfaceInterceptor goes the other way: it maps an
' incoming proxy call to a method of an original interface, converts the arguments inbound,
' invokes that method on a wrapped .NET object and converts the result outbound.
' ScriptObjectProxyGenerator is a singleton that holds one ProxyGenerator and builds target-less
' interface proxies driven by ScriptObjectInterceptor.
Imports System.Windows.Browser

Namespace Interop.Proxy

    Class ScriptObjectInterceptor : Implements Castle.DynamicProxy.IInterceptor

        Public Sub New(ByVal targetObject As ScriptObject)
            If targetObject Is Nothing Then Throw New ArgumentNullException("targetObject", "targetObject is nothing.")

            Me._targetObject = targetObject
        End Sub

        Public Sub Intercept(ByVal invocation As Castle.DynamicProxy.IInvocation) Implements Castle.DynamicProxy.IInterceptor.Intercept

            If invocation.Arguments IsNot Nothing Then
                For i As Integer = 0 To invocation.Arguments.Length - 1
                    ' Each argument is converted in place using the declared parameter type at the
                    ' same index. Complex objects become JSON strings, exceptions become a
                    ' serialized ExceptionWrapper, and interface-typed values that are not already
                    ' proxies get wrapped.
                    invocation.Arguments(i) = MarshalUtils.FixOutboundValue(invocation.Method.GetParameters()(i).ParameterType, invocation.Arguments(i))
                Next
            End If

            Dim result As Object
            Try
                ' The script member is looked up by the .NET method name alone, so interface
                ' overloads that share a name all reach the same script function.
                result = Me._targetObject.Invoke(invocation.Method.Name, invocation.Arguments)
            Catch ex As Exception
                ' The failure is logged with the method name and then rethrown unchanged, so
                ' callers still see the original exception.
                Debug.WriteLine(String.Format("Error when invoking {0} on ScriptObject: {1}", invocation.Method.Name, ex.ToString))
                Throw
            End Try

            ' Adapt result to match the method's return type
            invocation.ReturnValue = MarshalUtils.FixInboundValue(invocation.Method.ReturnType, result)
        End Sub

        Public ReadOnly Property TargetObject() As ScriptObject
            Get
                Return Me._targetObject
            End Get
        End Property

        Private _targetObject As ScriptObject

    End Class

    Class ScriptObjectInteropInterfaceInterceptor : Implements Castle.DynamicProxy.IInterceptor

        Public Sub New(ByVal originalInterfaceType As Type, ByVal wrappedObject As Object)
            If originalInterfaceType Is Nothing Then Throw New ArgumentNullException("originalInterfaceType", "originalInterfaceType is nothing.")
            If wrappedObject Is Nothing Then Throw New ArgumentNullException("wrappedObject", "wrappedObject is nothing.")
            If originalInterfaceType.IsInterface = False Then Throw New ArgumentException("originalInterfaceType must be a interface.", "originalInterfaceType")
            If originalInterfaceType.IsInstanceOfType(wrappedObject) = False Then Throw New ArgumentException("wrappedObject must implement originalInterfaceType.", "wrappedObject")

            Me._wrappedObject = wrappedObject
            ' Adds every method the interface declares. Dictionary.Add throws ArgumentException if
            ' two methods produce equal keys, meaning the same name and the same converted
            ' parameter-type sequence.
            Array.ForEach(originalInterfaceType.GetMethods, _
                Sub(mi)
                    Dim key = New MethodListKey(mi)
                    Me._methodList.Add(key, mi)
                End Sub)
        End Sub

        Public Sub Intercept(ByVal invocation As Castle.DynamicProxy.IInvocation) Implements Castle.DynamicProxy.IInterceptor.Intercept
            Try
                ' The key is built from the proxy's method in the same way as the keys in the map.
                ' Item throws KeyNotFoundException when there is no match; the Catch below asserts
                ' and then rethrows it.
                Dim mi = Me._methodList.Item(New MethodListKey(invocation.Method))

                Dim parameters = mi.GetParameters

                For i As Integer = 0 To parameters.Length - 1
                    ' Conversion uses the original interface's parameter types. For example, a
                    ' JSON string for a complex parameter is deserialized into that type, and a
                    ' Double sent for an Integer parameter goes through Convert.ChangeType.
                    invocation.Arguments(i) = MarshalUtils.FixInboundValue(parameters(i), invocation.Arguments(i))
                Next

                ' Called through reflection, so an exception thrown by the target arrives wrapped
                ' in TargetInvocationException.
                invocation.ReturnValue = mi.Invoke(Me._wrappedObject, invocation.Arguments)

                If invocation.ReturnValue IsNot Nothing Then
                    ' The result is converted against the proxy method's return type, not the
                    ' return type of mi.
                    invocation.ReturnValue = MarshalUtils.FixOutboundValue(invocation.Method.ReturnType, invocation.ReturnValue)
                End If
            Catch ex As System.Exception
                ' In debug builds this shows the failure before the exception propagates.
                Debug.Assert(False, ex.ToString)

                Throw
            End Try
        End Sub

        Public ReadOnly Property WrappedObject() As Object
            Get
                Return Me._wrappedObject
            End Get
        End Property

        ''' <summary>
        ''' A value key that matches methods by name plus parameter types, so overloads get separate
        ''' entries.
        ''' </summary>
        Private Structure MethodListKey

            Public Sub New(ByVal mi As Reflection.MethodInfo)
                If mi Is Nothing Then Throw New ArgumentNullException("mi", "mi is nothing.")

                Me.MethodName = mi.Name
                Me.ParameterTypes = ScriptObjectInteropInterfaceTypeGenerator.ConvertInterfaceMethodArgumentTypes(mi).ToArray()
            End Sub

            Public Overrides Function GetHashCode() As Integer
                If Me.MethodName Is Nothing Then Return 0

                ' XOR ignores order, so (A, B) and (B, A) hash alike, and a repeated type cancels
                ' out: (A, A) hashes the same as the bare name. Equals still tells these apart.
                Dim hashCode = Me.MethodName.GetHashCode
                If Me.ParameterTypes IsNot Nothing Then
                    For Each t As Type In Me.ParameterTypes
                        hashCode = hashCode Xor t.GetHashCode
                    Next
                End If

                Return hashCode
            End Function

            ''' <summary>
            ''' Names must match exactly (case-sensitive), and the parameter arrays must either both
            ''' be Nothing or be equal element by element in order.
            ''' </summary>
            Public Overrides Function Equals(ByVal obj As Object) As Boolean
                If obj Is Nothing Then Return False
                If Not TypeOf obj Is MethodListKey Then Return False

                Dim other = CType(obj, MethodListKey)
                If Not String.Equals(Me.MethodName, other.MethodName) Then Return False

                If Me.ParameterTypes Is Nothing Then
                    Return (other.ParameterTypes Is Nothing)
                Else
                    If other.ParameterTypes Is Nothing Then
                        Return False
                    Else
                        Return Me.ParameterTypes.SequenceEqual(other.ParameterTypes)
                    End If
                End If
            End Function

            Public Property MethodName() As String
            Public Property ParameterTypes() As Type()

        End Structure

        Private _wrappedObject As Object

        ''' <summary>
        ''' Field initializers run before the constructor body, so the map exists when the
        ''' constructor fills it.
        ''' </summary>
        Private _methodList As New Dictionary(Of MethodListKey, Reflection.MethodInfo)


    End Class

    ''' <summary>
    ''' A singleton: the constructor is private and all access goes through Instance.
    ''' </summary>
    Class ScriptObjectProxyGenerator

        Private Sub New()
            Me._proxyGenerator = New Castle.DynamicProxy.ProxyGenerator
        End Sub

        Public Function GetProxy(ByVal TInterface As Type, ByVal targetObject As ScriptObject) As Object
            If targetObject Is Nothing Then Throw New ArgumentNullException("targetObject", "targetObject is nothing.")
            If TInterface.IsInterface = False Then Throw New ArgumentException("TInterface must be an interface.", "TInterface")

            ' With no target, every call on the proxy is handled entirely by the interceptor.
            Return Me._proxyGenerator.CreateInterfaceProxyWithoutTarget(TInterface, New ScriptObjectInterceptor(targetObject))
        End Function

        Public Function GetProxy(Of TInterface As Class)(ByVal targetObject As ScriptObject) As TInterface
            Return GetProxy(GetType(TInterface), targetObject)
        End Function

        Public Shared ReadOnly Property Instance() As ScriptObjectProxyGenerator
            Get
                Return _instance
            End Get
        End Property

        ''' <summary>
        ''' Created once, when the type is first used, and shared by all callers.
        ''' </summary>
        Private Shared ReadOnly _instance As New ScriptObjectProxyGenerator

        Private _proxyGenerator As Castle.DynamicProxy.ProxyGenerator
    End Class

End Namespace
