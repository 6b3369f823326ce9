Imports System.Runtime.InteropServices
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports System.Threading

''' <summary>
''' An object of the script side (the GUI), held by its IDispatch pointer. Members are called by
''' name through the pointer's own table: GetIDsOfNames, then Invoke with DISPATCH_METHOD
''' (property accessors by their names get_X and set_X). There is no COM runtime here, so the
''' table's function pointers are called directly.
''' </summary>
''' <remarks>
''' A call made off the object's thread is sent to the SynchronizationContext it was created
''' with. With OneWayInvoke set, calls are posted there instead and return Nothing at once.
''' </remarks>
Public NotInheritable Class ScriptObject
    Implements IDisposable

    Private Const VT_DISPATCH As UShort = VarEnum.VT_DISPATCH
    Private Const VT_BSTR As UShort = VarEnum.VT_BSTR
    Private Const DISP_E_EXCEPTION As Integer = &H80020009

    Private _pointer As IntPtr
    Private ReadOnly _syncContext As SynchronizationContext
    Private ReadOnly _threadId As Integer
    Private ReadOnly _dispIds As New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)

    Public Property OneWayInvoke() As Boolean

    ''' <param name="addRef">True to take a reference of its own, as when the pointer is only
    ''' borrowed; False to take over the caller's reference.</param>
    Public Sub New(ByVal pointer As IntPtr, ByVal addRef As Boolean, ByVal syncContext As SynchronizationContext, ByVal threadId As Integer)
        If pointer = IntPtr.Zero Then Throw New ArgumentNullException("pointer")
        _pointer = pointer
        _syncContext = syncContext
        _threadId = threadId
        If addRef Then GetMethod(Of DispatchObject.IDispatchVtbl_AddRef)(1)(_pointer)
    End Sub

    ''' <summary>
    ''' The IDispatch pointer, still owned by this object.
    ''' </summary>
    Friend ReadOnly Property Pointer() As IntPtr
        Get
            If _pointer = IntPtr.Zero Then Throw New ObjectDisposedException(Me.GetType().Name)
            Return _pointer
        End Get
    End Property

    Private Function GetMethod(Of T As Class)(ByVal slot As Integer) As T
        Dim table As IntPtr = Marshal.ReadIntPtr(Pointer)
        Return CType(CObj(Marshal.GetDelegateForFunctionPointer(Marshal.ReadIntPtr(table, slot * IntPtr.Size), GetType(T))), T)
    End Function

    ''' <summary>
    ''' Calls the named member. Arguments go as DispatchObjectImplementerBase.ToScript gives them.
    ''' An unknown name or failed call throws COMException with the HRESULT; for DISP_E_EXCEPTION
    ''' its message is the description the object gave.
    ''' </summary>
    Public Function Invoke(ByVal name As String, ByVal ParamArray args As Object()) As Object
        If args Is Nothing Then args = New Object() {}
        If OneWayInvoke AndAlso _syncContext IsNot Nothing Then
            _syncContext.Post(Sub() InvokeDirect(name, args), Nothing)
            Return Nothing
        End If
        If _syncContext Is Nothing OrElse Thread.CurrentThread.ManagedThreadId = _threadId Then Return InvokeDirect(name, args)

        Dim result As Object = Nothing
        Dim failure As Exception = Nothing
        _syncContext.Send(Sub()
                              Try
                                  result = InvokeDirect(name, args)
                              Catch ex As Exception
                                  failure = ex
                              End Try
                          End Sub, Nothing)
        If failure IsNot Nothing Then Throw failure
        Return result
    End Function

    Private Function GetDispId(ByVal name As String) As Integer
        Dim dispId As Integer
        If _dispIds.TryGetValue(name, dispId) Then Return dispId
        Dim names As IntPtr = Marshal.AllocCoTaskMem(IntPtr.Size)
        Dim nameText As IntPtr = Marshal.StringToCoTaskMemUni(name)
        Dim dispIdCell As IntPtr = Marshal.AllocCoTaskMem(4)
        Try
            Marshal.WriteIntPtr(names, nameText)
            Dim hr = GetMethod(Of DispatchObject.IDispatchVtbl_GetIDsOfNames)(5)(Pointer, Guid.Empty, names, 1, 0, dispIdCell)
            If hr < 0 Then Throw New COMException(name, hr)
            dispId = Marshal.ReadInt32(dispIdCell)
        Finally
            Marshal.FreeCoTaskMem(dispIdCell)
            Marshal.FreeCoTaskMem(nameText)
            Marshal.FreeCoTaskMem(names)
        End Try
        _dispIds.Add(name, dispId)
        Return dispId
    End Function

    Private Function InvokeDirect(ByVal name As String, ByVal args As Object()) As Object
        Dim dispId = GetDispId(name)
        Dim size As Integer = Marshal.SizeOf(GetType(ComVariant))
        Dim params As New DispatchObject.DISPPARAMS With {.cArgs = CUInt(args.Length), .rgvarg = Marshal.AllocCoTaskMem(Math.Max(1, args.Length) * size)}
        Dim result As IntPtr = Marshal.AllocCoTaskMem(size)
        Dim excepInfo As IntPtr = Marshal.AllocCoTaskMem(Marshal.SizeOf(GetType(ComTypes.EXCEPINFO)))
        Try
            Marshal.StructureToPtr(New ComVariant, result, False)
            Marshal.StructureToPtr(New ComTypes.EXCEPINFO, excepInfo, False)
            ' The arguments go last-first.
            For i As Integer = 0 To args.Length - 1
                WriteVariant(DispatchObjectImplementerBase.ToScript(args(i), True), New IntPtr(params.rgvarg.ToInt64 + (args.Length - 1 - i) * size))
            Next

            Dim hr = GetMethod(Of DispatchObject.IDispatchVtbl_Invoke)(6)(Pointer, dispId, Guid.Empty, 0, DispatchInvokeFlags.DISPATCH_METHOD, params, result, excepInfo, IntPtr.Zero)
            If hr = DISP_E_EXCEPTION Then
                ' Read field by field: Mono does not marshal a BSTR field back into a String.
                Throw New COMException(Marshal.PtrToStringBSTR(Marshal.ReadIntPtr(excepInfo, Marshal.OffsetOf(GetType(ComTypes.EXCEPINFO), "bstrDescription").ToInt32())), hr)
            End If
            If hr < 0 Then Throw New COMException(name, hr)
            Return ReadVariant(result)
        Finally
            For i As Integer = 0 To args.Length - 1
                FreeVariant(New IntPtr(params.rgvarg.ToInt64 + i * size))
            Next
            FreeVariant(result)
            Marshal.DestroyStructure(excepInfo, GetType(ComTypes.EXCEPINFO))
            Marshal.FreeCoTaskMem(excepInfo)
            Marshal.FreeCoTaskMem(result)
            Marshal.FreeCoTaskMem(params.rgvarg)
        End Try
    End Function

    ''' <summary>
    ''' Objects go as VT_DISPATCH, lent for the call; other values as the runtime writes them.
    ''' </summary>
    Private Shared Sub WriteVariant(ByVal value As Object, ByVal address As IntPtr)
        If TypeOf value Is ScriptObject OrElse TypeOf value Is IComDispatchWrapper Then
            Dim pointer = If(TypeOf value Is ScriptObject, CType(value, ScriptObject).Pointer, CType(value, IComDispatchWrapper).GetPointerNoAddRef())
            Marshal.StructureToPtr(New ComVariant With {.vt = VT_DISPATCH, .pointerVal = pointer}, address, False)
        Else
            Marshal.GetNativeVariantForObject(value, address)
        End If
    End Sub

    ''' <summary>
    ''' A returned VT_DISPATCH carries a reference for the caller, which the new ScriptObject takes
    ''' over.
    ''' </summary>
    Private Function ReadVariant(ByVal address As IntPtr) As Object
        Dim v = CType(Marshal.PtrToStructure(address, GetType(ComVariant)), ComVariant)
        If v.vt = VT_DISPATCH Then
            If v.pointerVal = IntPtr.Zero Then Return Nothing
            Return New ScriptObject(v.pointerVal, False, _syncContext, _threadId)
        End If
        Return Marshal.GetObjectForNativeVariant(address)
    End Function

    ''' <summary>
    ''' Frees what a VARIANT here can own: a string. Lent and taken-over pointers are not released.
    ''' </summary>
    Private Shared Sub FreeVariant(ByVal address As IntPtr)
        Dim v = CType(Marshal.PtrToStructure(address, GetType(ComVariant)), ComVariant)
        If v.vt = VT_BSTR AndAlso v.pointerVal <> IntPtr.Zero Then Marshal.FreeBSTR(v.pointerVal)
    End Sub

    ''' <summary>
    ''' Finds the ScriptObject behind a typed object made by GetTypedObject, or obj itself when it
    ''' is a T.
    ''' </summary>
    Public Shared Function TryUnwrapTypedObject(Of T As Class)(ByVal obj As Object, ByRef result As T) As Boolean
        If obj IsNot Nothing AndAlso RemotingServices.IsTransparentProxy(obj) Then
            Dim proxy = TryCast(RemotingServices.GetRealProxy(obj), TypedObjectProxy)
            If proxy IsNot Nothing Then obj = proxy.Target
        End If
        result = TryCast(obj, T)
        Return result IsNot Nothing
    End Function

    ''' <summary>
    ''' An object of the interface type whose members call this script object's members of the
    ''' same names, converting arguments for script and results to the declared types.
    ''' </summary>
    Friend Function GetTypedObject(ByVal interfaceType As Type) As Object
        Return New TypedObjectProxy(interfaceType, Me).GetTransparentProxy()
    End Function

    Private NotInheritable Class TypedObjectProxy
        Inherits RealProxy

        Public ReadOnly Target As ScriptObject

        Public Sub New(ByVal interfaceType As Type, ByVal target As ScriptObject)
            MyBase.New(interfaceType)
            Me.Target = target
        End Sub

        Public Overrides Function Invoke(ByVal msg As IMessage) As IMessage
            Dim [call] = CType(msg, IMethodCallMessage)
            Try
                Dim method = CType([call].MethodBase, Reflection.MethodInfo)
                Dim result = Target.Invoke(method.Name, [call].Args)
                Dim value = If(method.ReturnType Is GetType(Void), Nothing, DispatchObjectImplementerBase.FromScript(method.ReturnType, result))
                Return New ReturnMessage(value, Nothing, 0, [call].LogicalCallContext, [call])
            Catch ex As Exception
                Return New ReturnMessage(ex, [call])
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Gives up this object's reference to the script object.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _pointer = IntPtr.Zero Then Return
        GetMethod(Of DispatchObject.IDispatchVtbl_Release)(2)(_pointer)
        _pointer = IntPtr.Zero
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The reference is given up on the object's own context where there is one. During shutdown
    ''' the script objects go away with the process.
    ''' </summary>
    Protected Overrides Sub Finalize()
        If Environment.HasShutdownStarted Then Return
        If _syncContext Is Nothing Then
            Dispose()
        Else
            _syncContext.Post(Sub() Dispose(), Nothing)
        End If
    End Sub
End Class
