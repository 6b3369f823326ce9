Imports System.Windows.Browser
Imports Newtonsoft.Json
Imports TalvoMex.I264Player.Silverlight.InteropContracts

Namespace Interop

    ' HACK: The Silverlight-side sends messages to the C#-side with json as the data format.
    ' This enable the C#-side to use strong typed object instead of ScriptObject or ValueObject.
    ' This part of code should be candidate of reuse.

    Public Module MarshalUtils

        Private Function NeedJsonMarshalling(ByVal arg As Object) As Boolean
            ' Nothing never needs JSON. FixOutboundValue returns Nothing before asking.
            If arg Is Nothing Then Return False

            Return NeedJsonMarshalling(arg.GetType())
        End Function

        ''' <summary>
        ''' Returns False for primitives, String and non-enumerable reference types. Returns True
        ''' for other value types and any other IEnumerable. For example, Int32 gives False,
        ''' DateTime or an enum gives True, List(Of Integer) gives True, and a plain class gives
        ''' False.
        ''' </summary>
        Public Function NeedJsonMarshalling(ByVal parameterType As Type) As Boolean
            ' HACK: We make no effort to check if parameterType is markable as some
            ' action may result the Silverlight plugin bomb out silently on my machine.

            If parameterType.IsPrimitive OrElse parameterType.Equals(GetType(String)) OrElse (Not GetType(System.Collections.IEnumerable).IsAssignableFrom(parameterType) AndAlso Not parameterType.IsValueType) Then Return False

            Return True
        End Function


        Public Function FixInboundValue(ByVal parameterType As Type, ByVal argValue As Object) As Object
            Return FixInboundValue(parameterType, String.Empty, argValue)
        End Function

        Public Function FixInboundValue(ByVal parameterType As Type, ByVal parameterName As String, ByVal argValue As Object) As Object
            If parameterType Is Nothing Then Throw New ArgumentNullException("parameterType", "parameterType is nothing.")
            ' The placeholder is only used as the parameter name in a thrown ArgumentException.
            If String.IsNullOrEmpty(parameterName) Then parameterName = "<Unknown>"

            ' Silverlight store null values as DBNull.Value and Silverlight's boxing/unbox behavior
            ' broke it back to null when do unboxing.
            ' Therefore, if an object can be null and the object is null, what we receives will be
            ' DBNull.Value, not null.

            ' To fix the issue, treat DBNull.Value as Nothing and leave the coersion of value types
            ' and Nullable(Of ) types to the CLR.
            If argValue Is DBNull.Value Then argValue = Nothing

            ' Nothing is returned even for value types. MethodInfo.Invoke then passes the
            ' parameter type's default.
            If argValue Is Nothing Then
                Return Nothing
            ElseIf TypeOf (argValue) Is Double AndAlso parameterType.Equals(GetType(Double)) = False Then
                ' Numeric types are normally cast to double in a ScriptableObject (argValue was a System.Double here). Handle this.
                parameterType = If(Nullable.GetUnderlyingType(parameterType), parameterType)
                If parameterType.IsEnum Then
                    ' The Double is converted to the enum's underlying type first, with banker's
                    ' rounding. For example, 2.0 gives member value 2 and 2.5 also gives 2. A
                    ' value out of range throws OverflowException.
                    argValue = [Enum].ToObject(parameterType, Convert.ChangeType(argValue, [Enum].GetUnderlyingType(parameterType), Globalization.CultureInfo.InvariantCulture))
                Else
                    ' Because this test precedes the JSON test, Decimal and similar structs sent
                    ' as numbers are converted here, not deserialized.
                    argValue = Convert.ChangeType(argValue, parameterType, Globalization.CultureInfo.InvariantCulture)
                End If
            ElseIf TypeOf (argValue) Is ScriptObject Then
                ' Handle converting an 'object' sent back by JavaScript into an instance of
                ' parameterType. We'll receive a System.Windows.Browser.ScriptObject instance
                ' here no matter what the original type was in JavaScript.
                If parameterType.IsInterface Then
                    argValue = CType(argValue, ScriptObject).As(parameterType)
                ElseIf (parameterType.IsInstanceOfType(argValue) = False) Then
                    ' For non-interface types, a ScriptObject passes only when parameterType is
                    ' ScriptObject or a base of it.
                    Throw New System.ArgumentException("Can't convert a ScriptableObject to " + parameterType.Name, parameterName)
                End If
            ElseIf NeedJsonMarshalling(parameterType) Then
                'HACK: For objects, marshal them from ScriptObject instances over to the C# side
                '      as JSON strings and re-constitute them there.
                argValue = JsonConvert.DeserializeObject(CStr(argValue), parameterType)

            ElseIf GetType(Exception).IsAssignableFrom(parameterType) Then
                ' Exceptions arrive as JSON ExceptionWrapper text, produced by FixOutboundValue on
                ' the other side.
                argValue = JsonConvert.DeserializeObject(Of ExceptionWrapper)(CStr(argValue)).ToException

            Else

                ' Reached by primitives, String and non-enumerable classes that are not
                ' exceptions.
                argValue = Convert.ChangeType(argValue, parameterType, Globalization.CultureInfo.InvariantCulture)

            End If

            Return argValue
        End Function

        Public Function FixInboundValue(ByVal parameter As System.Reflection.ParameterInfo, ByVal argValue As Object) As Object
            Return FixInboundValue(parameter.ParameterType, parameter.Name, argValue)
        End Function

        Public Function FixOutboundValue(ByVal declaredValueType As Type, ByVal value As Object) As Object
            If declaredValueType Is Nothing Then Throw New ArgumentNullException("declaredValueType", "declaredValueType is nothing.")

            If value Is Nothing Then Return Nothing
            ' The runtime type decides this, not declaredValueType. Exceptions are non-enumerable
            ' reference types, so they fall through to the next test.
            If NeedJsonMarshalling(value) Then Return JsonConvert.SerializeObject(value)
            If TypeOf (value) Is Exception Then Return JsonConvert.SerializeObject(New ExceptionWrapper(CType(value, Exception)))

            'HACK: We didn't do check if value implements declaredValueType. Or we may get bomb-out
            ' if things goes wrong. 
            ' If declaredValueType is a Interop Interface, automatically wrap any instance that
            ' is not a proxy object into a new instance of that Interop Interface.
            Dim returnNewWrappedObj = (declaredValueType.IsInterface AndAlso (Not TypeOf (value) Is Castle.DynamicProxy.IProxyTargetAccessor))
            ' Values that are already Castle proxies pass unchanged, so a proxy is not wrapped a
            ' second time.
            Return If(returnNewWrappedObj, Proxy.ScriptObjectWrapperGenerator.Instance.WrapObject(declaredValueType, value), value)
        End Function

        ''' <summary>
        ''' Unmarshals a object from its json value to the native one.
        ''' </summary>
        Public Function Unmarshal(ByVal obj As IJsonMarshaler, ByVal type As Type) As Object
            If obj Is Nothing Then Throw New ArgumentNullException("obj", "obj is nothing.")
            If type Is Nothing Then Throw New ArgumentNullException("type", "type is nothing.")

            Return JsonConvert.DeserializeObject(obj.GetJson(), type)
        End Function


        ''' <summary>
        ''' Json.NET builds this through the parameterless constructor and public properties.
        ''' InnerException nests the same shape recursively.
        ''' </summary>
        Public Class ExceptionWrapper

            Public Sub New()
            End Sub

            Public Sub New(ByVal ex As Exception)
                If ex Is Nothing Then Throw New ArgumentNullException("ex", "ex is nothing.")
                ' The assembly-qualified name lets Type.GetType resolve types outside the calling
                ' assembly and mscorlib.
                Me.ExceptionTypeName = ex.GetType.AssemblyQualifiedName
                Me.ExceptionName = ex.GetType.FullName
                Me.Message = ex.Message
                Me.StackTrace = ex.StackTrace
                If ex.InnerException IsNot Nothing Then
                    Me.InnerException = New ExceptionWrapper(ex.InnerException)
                End If
            End Sub

            Public Function ToException() As Exception
                Dim innerException As Exception = Nothing
                If Me.InnerException IsNot Nothing Then
                    ' The inner chain is rebuilt innermost first, then attached to each outer
                    ' exception.
                    innerException = Me.InnerException.ToException
                End If

                Try
                    Dim exceptionType As Type = Type.GetType(Me.ExceptionTypeName)
                    ' Only arguments 1 to 3 are used, so the message is Message, a newline, then
                    ' StackTrace, without the type name. An unresolvable type (Nothing) or one
                    ' without a (String, Exception) constructor throws here and takes the
                    ' fallback.
                    Dim result = CType(Activator.CreateInstance(exceptionType, _
                        String.Format("{1}{2}{3}", Me.ExceptionName, Me.Message, Environment.NewLine, Me.StackTrace), _
                        innerException), _
                        System.Exception)
                    Return result
                Catch ex As System.Exception
                    ' The fallback keeps the original type name at the front of the message.
                    Return New WrappedException(String.Format("{0}: {1}{2}{3}", Me.ExceptionName, Me.Message, Environment.NewLine, Me.StackTrace), innerException)
                End Try
            End Function

            Public Property ExceptionTypeName() As String
            Public Property ExceptionName() As String
            Public Property Message() As String
            Public Property InnerException() As ExceptionWrapper
            Public Property StackTrace() As String

        End Class

    End Module

End Namespace
