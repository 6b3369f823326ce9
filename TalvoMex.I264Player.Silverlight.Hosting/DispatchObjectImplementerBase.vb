Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports Newtonsoft.Json
Imports TalvoMex.I264Player.Common

''' <summary>
''' Base of the host objects handed to script. Script calls their members by name through a
''' DispatchObject, which the object creates for itself on first use, so the object can be returned
''' to script wherever an IComDispatchWrapper is expected.
''' </summary>
''' <remarks>
''' Arguments arrive as script sends them: numbers as Double, enums, structures and collections as
''' JSON strings, objects as ScriptObject. Each is converted to the declared parameter type; an
''' interface parameter gets a typed object that calls the script object back. Results go back the
''' same way, and objects that are neither values nor IComDispatchWrapper are wrapped for script.
''' </remarks>
Public MustInherit Class DispatchObjectImplementerBase
    Inherits LoggableClass
    Implements ILateBoundMethodCall, IComDispatchWrapper, IDisposable

    Private _target As Object
    Private _disposed As Boolean
    Private _dispatchObject As DispatchObject
    ''' <summary>Members script may call, by the name script uses, case-insensitive.</summary>
    Private _methods As Dictionary(Of String, List(Of MethodInfo))

    Public Event Disposed As EventHandler Implements ILateBoundMethodCall.Disposed

    Protected Sub New()
        _target = Me
    End Sub

    ''' <summary>
    ''' Exposes another object's members, for results that are not host objects themselves.
    ''' </summary>
    Private Sub New(ByVal target As Object)
        _target = target
    End Sub

    ''' <summary>
    ''' By default only the members of the contracts the object implements are reached by script,
    ''' not those of the bridge itself (ILateBoundMethodCall, IComDispatchWrapper).
    ''' </summary>
    Protected Overridable Function ShouldIncludeMethod(ByVal mi As MethodInfo) As Boolean
        Dim type As Type = _target.GetType()
        Return type.GetInterfaces().Any(
            Function(i) i IsNot GetType(ILateBoundMethodCall) AndAlso i IsNot GetType(IComDispatchWrapper) AndAlso
                type.GetInterfaceMap(i).TargetMethods.Any(Function(t) t.MethodHandle.Equals(mi.MethodHandle)))
    End Function

    ''' <summary>
    ''' An interface member is found under the interface's name for it (its implementation may be
    ''' private or named otherwise); every public method under its own name.
    ''' </summary>
    Private Function GetMethods() As Dictionary(Of String, List(Of MethodInfo))
        If _methods Is Nothing Then
            Dim methods As New Dictionary(Of String, List(Of MethodInfo))(StringComparer.InvariantCultureIgnoreCase)
            Dim add = Sub(name As String, mi As MethodInfo)
                          If Not ShouldIncludeMethod(mi) Then Return
                          If Not methods.ContainsKey(name) Then methods.Add(name, New List(Of MethodInfo))
                          If Not methods(name).Any(Function(m) m.MethodHandle.Equals(mi.MethodHandle)) Then methods(name).Add(mi)
                      End Sub
            Dim type As Type = _target.GetType()
            For Each i As Type In type.GetInterfaces()
                Dim map = type.GetInterfaceMap(i)
                For n As Integer = 0 To map.InterfaceMethods.Length - 1
                    add(map.InterfaceMethods(n).Name, map.TargetMethods(n))
                Next
            Next
            For Each mi As MethodInfo In type.GetMethods(BindingFlags.Public Or BindingFlags.Instance)
                add(mi.Name, mi)
            Next
            _methods = methods
        End If
        Return _methods
    End Function

    Public Function HasMethod(ByVal methodName As String) As Boolean Implements ILateBoundMethodCall.HasMethod
        Return GetMethods().ContainsKey(methodName)
    End Function

    Public Function InvokeMethod(ByVal methodName As String, ByVal args As Object()) As Object Implements ILateBoundMethodCall.InvokeMethod
        CheckDisposed()
        If args Is Nothing Then args = New Object() {}
        Dim candidates As List(Of MethodInfo) = Nothing
        Dim method As MethodInfo = Nothing
        If GetMethods().TryGetValue(methodName, candidates) Then
            method = candidates.FirstOrDefault(Function(m) m.GetParameters().Length = args.Length)
        End If
        If method Is Nothing Then Throw New MissingMemberException(_target.GetType().Name, methodName)

        Dim parameters = method.GetParameters()
        Dim values(args.Length - 1) As Object
        For i As Integer = 0 To args.Length - 1
            values(i) = FromScript(parameters(i).ParameterType, args(i))
        Next

        Dim result As Object = Nothing
        Try
            result = method.Invoke(_target, values)
        Catch ex As TargetInvocationException
            ' The member's own exception goes on, so script sees its message.
            ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
        End Try
        Return ToScript(result, False)
    End Function

    ''' <summary>
    ''' Converts a value script sent into type.
    ''' </summary>
    Friend Shared Function FromScript(ByVal type As Type, ByVal value As Object) As Object
        If value Is Nothing OrElse value Is DBNull.Value Then Return Nothing
        If type.IsInstanceOfType(value) Then Return value
        If TypeOf value Is ScriptObject Then
            If type.IsInterface Then Return CType(value, ScriptObject).GetTypedObject(type)
            Throw New ArgumentException("Can't convert a script object to " & type.Name)
        End If
        If TypeOf value Is Double AndAlso type.IsEnum Then
            Return [Enum].ToObject(type, Convert.ChangeType(value, [Enum].GetUnderlyingType(type), Globalization.CultureInfo.InvariantCulture))
        End If
        If TypeOf value Is String AndAlso NeedsJson(type) Then Return JsonConvert.DeserializeObject(CStr(value), type)
        Return Convert.ChangeType(value, type, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Converts a value for script. Arguments of calls into script carry 64-bit integers as
    ''' strings; results go as they are, and DispatchObject turns them into doubles.
    ''' </summary>
    Friend Shared Function ToScript(ByVal value As Object, ByVal isArgument As Boolean) As Object
        If value Is Nothing Then Return Nothing
        Dim scriptObj As ScriptObject = Nothing
        If ScriptObject.TryUnwrapTypedObject(Of ScriptObject)(value, scriptObj) Then Return scriptObj
        If TypeOf value Is IComDispatchWrapper Then Return value
        If TypeOf value Is Exception Then
            Dim ex = CType(value, Exception)
            Return JsonConvert.SerializeObject(New With {.ExceptionTypeName = ex.GetType().AssemblyQualifiedName, .ExceptionName = ex.GetType().FullName, ex.Message, ex.StackTrace})
        End If
        If isArgument AndAlso (TypeOf value Is Long OrElse TypeOf value Is ULong) Then Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        If NeedsJson(value.GetType()) Then Return JsonConvert.SerializeObject(value)
        If value.GetType().IsPrimitive OrElse TypeOf value Is String Then Return value
        Return New ObjectWrapper(value)
    End Function

    ''' <summary>
    ''' Enums, structures and collections cross as JSON; numbers, strings and other objects do not.
    ''' </summary>
    Private Shared Function NeedsJson(ByVal type As Type) As Boolean
        If type.IsPrimitive OrElse type Is GetType(String) Then Return False
        Return type.IsValueType OrElse GetType(Collections.IEnumerable).IsAssignableFrom(type)
    End Function

    Private NotInheritable Class ObjectWrapper
        Inherits DispatchObjectImplementerBase

        Public Sub New(ByVal target As Object)
            MyBase.New(target)
        End Sub
    End Class

#Region "IComDispatchWrapper"

    Private ReadOnly Property DispatchObject() As DispatchObject
        Get
            CheckDisposed()
            If _dispatchObject Is Nothing Then _dispatchObject = New DispatchObject(Me)
            Return _dispatchObject
        End Get
    End Property

    Public Function AddRef() As UInteger Implements IComDispatchWrapper.AddRef
        Return DispatchObject.AddRef()
    End Function

    Public Function GetPointer() As IntPtr Implements IComDispatchWrapper.GetPointer
        Return DispatchObject.GetPointer()
    End Function

    Public Function GetPointerNoAddRef() As IntPtr Implements IComDispatchWrapper.GetPointerNoAddRef
        Return DispatchObject.GetPointerNoAddRef()
    End Function

    Public Function Release() As UInteger Implements IComDispatchWrapper.Release
        Return DispatchObject.Release()
    End Function

#End Region

#Region "IDisposable"

    Public ReadOnly Property IsDisposed() As Boolean Implements ILateBoundMethodCall.IsDisposed
        Get
            Return _disposed
        End Get
    End Property

    Protected Sub CheckDisposed()
        If _disposed Then Throw New ObjectDisposedException(Me.GetType().Name)
    End Sub

    ''' <summary>
    ''' Raises Disposed, on which the DispatchObject drops this object and gives up the managed
    ''' side's reference.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not _disposed Then
            _disposed = True
            If disposing Then RaiseEvent Disposed(Me, EventArgs.Empty)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
