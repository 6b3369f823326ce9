Imports System.Reflection
'''<summary>
''' A wrapper class which handles the dispatch implementation details.
''' </summary>
''' <remarks>Not thread-safe.</remarks>
Public NotInheritable Class DispatchObject
    Inherits Runtime.ConstrainedExecution.CriticalFinalizerObject
    Implements IComDispatchWrapper

#Region "COM Interop"

    ''' <summary>
    ''' Sequential layout keeps the fields in the order the native DISPPARAMS uses, so a ByRef
    ''' DISPPARAMS reads the caller's struct directly.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayoutAttribute(System.Runtime.InteropServices.LayoutKind.Sequential)> _
    Public Structure DISPPARAMS
        Public rgvarg As IntPtr
        Public rgdispidNamedArgs As IntPtr
        Public cArgs As UInteger
        Public cNamedArgs As UInteger
    End Structure
    ''' <summary>
    ''' Handed back for names the implementer lacks, and cached under that name so later lookups
    ''' skip HasMethod.
    ''' </summary>
    Private Const DISPID_UNKNOWN As Integer = -1

    ''' <summary>
    ''' COM IDispatch interface identifier (IID).
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared ReadOnly IID_IDispatch As Guid = New Guid("{00020400-0000-0000-C000-000000000046}")

    ''' <summary>
    ''' COM IUnknown interface identifier (IID).
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared ReadOnly IID_IUnknown As Guid = New Guid("{00000000-0000-0000-C000-000000000046}")

    <System.Runtime.InteropServices.UnmanagedFunctionPointerAttribute(Runtime.InteropServices.CallingConvention.StdCall)> _
    Public Delegate Function IDispatchVtbl_QueryInterface(ByVal This As IntPtr, <System.Runtime.InteropServices.InAttribute()> ByRef riid As Guid, <System.Runtime.InteropServices.OutAttribute()> ByRef ppvObject As IntPtr) As Integer
    <System.Runtime.InteropServices.UnmanagedFunctionPointerAttribute(Runtime.InteropServices.CallingConvention.StdCall)> _
    Public Delegate Function IDispatchVtbl_AddRef(ByVal This As IntPtr) As UInteger
    <System.Runtime.InteropServices.UnmanagedFunctionPointerAttribute(Runtime.InteropServices.CallingConvention.StdCall)> _
    Public Delegate Function IDispatchVtbl_Release(ByVal This As IntPtr) As UInteger
    <System.Runtime.InteropServices.UnmanagedFunctionPointerAttribute(Runtime.InteropServices.CallingConvention.StdCall)> _
    Public Delegate Function IDispatchVtbl_GetTypeInfoCount(ByVal This As IntPtr, <System.Runtime.InteropServices.OutAttribute()> ByRef pctinfo As UInteger) As Integer
    <System.Runtime.InteropServices.UnmanagedFunctionPointerAttribute(Runtime.InteropServices.CallingConvention.StdCall)> _
    Public Delegate Function IDispatchVtbl_GetTypeInfo(ByVal This As IntPtr, ByVal iTInfo As UInteger, ByVal lcid As UInteger, <System.Runtime.InteropServices.OutAttribute()> ByRef ppTInfo As IntPtr) As Integer
    <System.Runtime.InteropServices.UnmanagedFunctionPointerAttribute(Runtime.InteropServices.CallingConvention.StdCall)> _
    Public Delegate Function IDispatchVtbl_GetIDsOfNames(ByVal This As IntPtr, <System.Runtime.InteropServices.InAttribute()> ByRef riid As Guid, ByVal ppRgszNames As IntPtr, ByVal cNames As UInteger, ByVal lcid As UInteger, ByVal rgDispId As IntPtr) As Integer
    ''' <summary>
    ''' This struct only holds the delegates. The native table is written slot by slot in the
    ''' constructor, so its field order does not decide the native layout.
    ''' </summary>
    Public Structure IDispatchVtbl
        Public QueryInterface As IDispatchVtbl_QueryInterface
        Public AddRef As IDispatchVtbl_AddRef
        Public Release As IDispatchVtbl_Release
        Public GetTypeInfoCount As IDispatchVtbl_GetTypeInfoCount
        Public GetTypeInfo As IDispatchVtbl_GetTypeInfo
        Public GetIDsOfNames As IDispatchVtbl_GetIDsOfNames
        Public Invoke As IDispatchVtbl_Invoke
    End Structure
    <System.Runtime.InteropServices.UnmanagedFunctionPointerAttribute(Runtime.InteropServices.CallingConvention.StdCall)> _
     Public Delegate Function IDispatchVtbl_Invoke(ByVal This As IntPtr, ByVal dispIdMember As Integer, <System.Runtime.InteropServices.InAttribute()> ByRef riid As Guid, ByVal lcid As UInteger, ByVal wFlags As DispatchInvokeFlags, ByRef pDispParams As DISPPARAMS, ByVal pVarResult As IntPtr, ByVal pExcepInfo As IntPtr, ByVal puArgErr As IntPtr) As Integer

#End Region
    ''' <summary>
    ''' Keep a static list of instances.  Otherwise they're GC'ed as soon as no managed reference is left.
    ''' Also provides an indication of how many instances are still alive.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared ReadOnly _instances As List(Of DispatchObject)
    ''' <summary>
    '''The COM interface pointer for the dispatch interface.
    ''' </summary>
    ''' <remarks></remarks>
    Private _objectPtr As IntPtr
    ''' <summary>
    ''' The implementation of the dispatch methods.
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents _implementer As ILateBoundMethodCall

    ''' <summary>
    ''' Holding the delegates here keeps them reachable while native code holds function
    ''' pointers made from them. Collecting them would leave those pointers dangling.
    ''' </summary>
    Private _vtable As IDispatchVtbl
    ''' <summary>
    ''' Reference count maintained by COM.
    ''' </summary>
    ''' <remarks></remarks>
    Private _referenceCount As UInteger
    ''' <summary>
    ''' Maps method names to dispIds for the dispatch implementation.
    ''' </summary>
    ''' <remarks></remarks>
    Private _methodNameDispIdMappings As New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)
    ''' <summary>
    ''' Converts dispIds back to method names (needed for running the method).
    ''' </summary>
    ''' <remarks></remarks>
    Private _dispIdMethodNameMappings As New Dictionary(Of Integer, String)
    ''' <summary>The last dispId handed out.  Each new method name gets the next number.</summary>
    ''' <remarks></remarks>
    Private _dispIdCounter As Integer = 1000

    ''' <summary>
    ''' The implementer may be disposed by "someone else" underneath us.
    ''' When that happens we want to stop forwarding calls and return errors instead.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub _implementer_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles _implementer.Disposed
        ' Dropping the implementer also gives up the managed side's reference, so the native
        ' block is freed once script holds none.
        Me.ManagedSideDispose()
    End Sub

    ''' static initialization of the instance list
    Shared Sub New()
        ' Membership in this list is what keeps each instance, and through it the vtable
        ' delegates, alive until FinalRelease.
        _instances = New List(Of DispatchObject)
    End Sub

#Region "IDispatch Implementation"

    ''' <summary>
    ''' Only the IDispatch and IUnknown interfaces are handed out.
    ''' </summary>
    ''' <param name="This"></param>
    ''' <param name="riid"></param>
    ''' <param name="ppvObject"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function QueryInterface(ByVal This As IntPtr, <System.Runtime.InteropServices.InAttribute()> ByRef riid As Guid, <System.Runtime.InteropServices.OutAttribute()> ByRef ppvObject As IntPtr) As Integer

        ' A null interface pointer is rejected before any state is touched.
        If This = IntPtr.Zero Then Return &H80004003 'E_POINTER

        ' IDispatch starts with the IUnknown methods, so the same pointer serves both
        ' interfaces.
        If (Not riid.Equals(DispatchObject.IID_IDispatch)) AndAlso (Not riid.Equals(DispatchObject.IID_IUnknown)) Then
            ppvObject = IntPtr.Zero
            Return &H80004002 'E_NOINTERFACE

        End If

        ' The pointer handed out is a new reference the caller will Release, so the count must
        ' go up first.
        AddRef(This)
        ppvObject = This
        Return 0 'S_OK
    End Function

    ''' <summary>
    ''' COM reference counting.
    ''' </summary>
    ''' <param name="This"></param>
    ''' <returns></returns> 
    ''' <remarks></remarks>
    Private Function AddRef(ByVal This As IntPtr) As UInteger
        ' Once the count has hit zero the block is freed, so returning 0 here stops a stale
        ' pointer from raising the count again.
        If This = IntPtr.Zero Then Return 0
        If _referenceCount = 0 Then Return 0
        _referenceCount += 1
        Return _referenceCount

    End Function

    ''' <summary>
    ''' When the reference count drops to zero, we need to free the native memory
    ''' so that all the internals can be GC'ed.  <see cref="_implementer_Disposed"/>.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub FinalRelease()

        If _implementer IsNot Nothing Then
            'The underlying implementation is not disposed here; it belongs to whoever created it.

        End If

        'Overwrite the vtable pointer so that late calls through a stale pointer fail visibly, then free the memory.
        System.Runtime.InteropServices.Marshal.WriteIntPtr(Me._objectPtr, 0, New IntPtr(If(IntPtr.Size = 8, &HDEADC0DEDEADC0DEL, &HDEADC0DE)))
        ' The marker is written before freeing because after FreeCoTaskMem the block may no
        ' longer be written.
        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(Me._objectPtr)
        ' A zero pointer makes CheckDisposed throw, so the public AddRef, Release and
        ' GetPointer fail after final release.
        Me._objectPtr = IntPtr.Zero
        ' The list is only trimmed before shutdown begins. During shutdown it is left as is.
        If Not Environment.HasShutdownStarted Then
            Try
                ' Once removed, nothing shared references this instance, so it and its
                ' delegates become collectable.
                _instances.Remove(Me)
            Catch ex As Exception
                Debug.Write("An unhandled exception occurred in " & System.Reflection.MethodInfo.GetCurrentMethod.Name & ", ex=" & ex.ToString)
            End Try
        End If
        ' The native memory is already freed, so finalization has nothing left to do.
        System.GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' COM reference counting, with finalization when the count drops to zero.
    ''' </summary>
    ''' <param name="This"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Release(ByVal This As IntPtr) As UInteger
        ' A count of zero means the block is already freed. Extra Release calls return 0
        ' without freeing twice.
        If This = IntPtr.Zero Then Return 0
        If _referenceCount = 0 Then Return 0

        _referenceCount -= 1
        ' Reaching zero frees the native block, so This must not be used by the caller
        ' afterwards.
        If _referenceCount = 0 Then FinalRelease()
        Return _referenceCount
    End Function


    ''' <summary>
    ''' The dispatch interface exposes no type info.
    ''' </summary>
    ''' <param name="This"></param>
    ''' <param name="pctinfo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetTypeInfoCount(ByVal This As IntPtr, <System.Runtime.InteropServices.Out()> ByRef pctinfo As UInteger) As Integer
        ' No type library is offered, so callers get a count of zero and must bind through
        ' GetIDsOfNames.
        If This = IntPtr.Zero Then Return &H80004003 'E_POINTER
        pctinfo = 0
        Return 0 'S_OK
    End Function

    ''' <summary>
    ''' The dispatch interface exposes no type info.
    ''' </summary>
    ''' <param name="This"></param>
    ''' <param name="iTInfo"></param>
    ''' <param name="lcid"></param>
    ''' <param name="ppTInfo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetTypeInfo(ByVal This As IntPtr, ByVal iTInfo As UInteger, ByVal lcid As UInteger, <System.Runtime.InteropServices.Out()> ByRef ppTInfo As IntPtr) As Integer
        If This = IntPtr.Zero Then Return &H80004003 'E_POINTER
        Return &H80000001 'E_NOTIMPL
    End Function

    ''' <summary>
    ''' Uses the name of a method to return an associated dispId to identify the member on subsequent calls to Invoke.
    ''' </summary>
    ''' <param name="This">The interface pointer.</param>
    ''' <param name="riid">Reserved.</param>
    ''' <param name="ppRgszNames">A string naming a member for which the dispID value is to be returned.
    ''' </param>
    ''' <param name="cNames">The number of name items to be examined.   Currently this can only be 1.</param>
    ''' <param name="lcid">Locale of the names.</param>
    ''' <param name="rgDispId">Output of a dispId number which corresponds to the method.  Henceforth, you use this number
    ''' to reference the method to call.</param>
    ''' <returns><para>S_OK ((HRESULT)0x00000000L)</para>
    ''' <para>DISP_E_UNKNOWNNAME ((HRESULT)0x80020006L) - The name was not known; the returned dispID is DISPID_UNKNOWN (-1)</para>
    ''' <para>E_INVALIDARG ((HRESULT)0x80070057L) - One or more arguments are invalid.</para>
    ''' <para>E_POINTER ((HRESULT)0x80004003L) - The interface pointer is null.</para></returns>
    ''' <remarks>String comparison is case-insensitive.</remarks>
    Private Function GetIDsOfNames(ByVal This As IntPtr, <System.Runtime.InteropServices.In()> ByRef riid As Guid, ByVal ppRgszNames As IntPtr, ByVal cNames As UInteger, ByVal lcid As UInteger, ByVal rgDispId As IntPtr) As Integer
        'Figure out an dispId for the name, remember it in mappings (if it doesn't exist) and return it to the caller.

        Dim dispId As Integer
        If This = IntPtr.Zero Then Return &H80004003 'E_POINTER
        ' Only one name per call is handled. Requests with parameter names as well (cNames >
        ' 1) are refused.
        If (ppRgszNames = IntPtr.Zero) OrElse (cNames <> 1) OrElse (rgDispId = IntPtr.Zero) Then Return &H80070057 'E_INVALIDARG
        ' Once the implementer is dropped, no new names are resolved.
        If _implementer Is Nothing Then Return &H80004005 'E_FAIL

        '[in] Pointer to an element of an array of LPOLESTR items, each of which is a member name to be mapped into its corresponding dispID.
        '[out] Pointer to an array of, at a minimum, cNames LONG integers set by the caller, each of which receives a dispID corresponding to the member name in the same array position within the rgszNames parameter.
        'Currently only 1 element is permitted in the ppRgsNames array.

        'Extract the name from ppRgsNames (really first value in array of strings).
        Dim methodName As String = System.Runtime.InteropServices.Marshal.PtrToStringUni(System.Runtime.InteropServices.Marshal.ReadIntPtr(ppRgszNames))

        ' The dictionary ignores case, so "Play" and "play" share one dispId. A name found
        ' unknown once stays unknown for this object.
        If Not _methodNameDispIdMappings.TryGetValue(methodName, dispId) Then
            'Go see if we can get the for the name.
            dispId = If(_implementer.HasMethod(methodName), System.Threading.Interlocked.Increment(_dispIdCounter), DISPID_UNKNOWN)
            _methodNameDispIdMappings.Add(methodName, dispId)
            If dispId <> DISPID_UNKNOWN Then
                ' Only real ids are reverse-mapped, so an Invoke with -1 ends in
                ' DISP_E_MEMBERNOTFOUND.
                _dispIdMethodNameMappings.Add(dispId, methodName)
            End If
        End If
        'Write dispId to rgDispId (pointer, remember).
        System.Runtime.InteropServices.Marshal.WriteInt32(rgDispId, dispId)
        ' The id is written even on failure, so the caller sees -1 next to DISP_E_UNKNOWNNAME.
        Return If((dispId = DISPID_UNKNOWN), &H80020006, 0) 'DISP_E_UNKNOWNNAME, S_OK
    End Function

    Private Function Invoke(ByVal This As IntPtr, ByVal dispIdMember As Integer, <System.Runtime.InteropServices.InAttribute()> ByRef riid As Guid, ByVal lcid As UInteger, ByVal wFlags As DispatchInvokeFlags, ByRef pDispParams As DISPPARAMS, ByVal pVarResult As IntPtr, ByVal pExcepInfo As IntPtr, ByVal puArgErr As IntPtr) As Integer
        Dim rv As Integer = 0 'S_OK
        If This = IntPtr.Zero Then Return &H80004003 'E_POINTER

        Try
            Dim methodName As String = Nothing
            ' Only ids handed out by GetIDsOfNames on this object are accepted.
            If Not _dispIdMethodNameMappings.TryGetValue(dispIdMember, methodName) Then
                'The dispatch Id is unknown.
                Return &H80020003 'DISP_E_MEMBERNOTFOUND
            End If

            ' The name is still known, but the implementer was dropped by ManagedSideDispose.
            ' This is reported as an exception, not as a missing member.
            If _implementer Is Nothing Then
                FillExceptionIfNotNull(pExcepInfo, New ObjectDisposedException(Me.GetType.Name))
                Return &H80020009 'DISP_E_EXCEPTION
            End If

            If pDispParams.cNamedArgs > 0 Then
                'Named arguments are not supported.
                Return &H80020007 'DISP_E_NONAMEDARGS
            End If
            ' This is a bit test, so a call with DISPATCH_METHOD combined with other flags
            ' still passes. Pure property gets and puts are refused.
            If (wFlags And DispatchInvokeFlags.DISPATCH_METHOD) <> DispatchInvokeFlags.DISPATCH_METHOD Then
                'We only accept this flag.  PROPERTY_GETs come in as Methods
                Return &H80020003 'DISP_E_MEMBERNOTFOUND
            End If
            'We know the dispIdMember.  Arguments arrive in reverse order.
            Dim args(CInt(pDispParams.cArgs) - 1) As Object
            ' rgvarg holds the arguments last-first. With cArgs = 3, element 0 goes to args(2)
            ' and element 2 to args(0). With cArgs = 0 the array is empty and the loop does
            ' not run.
            For i As Integer = CInt(pDispParams.cArgs) - 1 To 0 Step -1
                Dim variantAdr As New IntPtr(pDispParams.rgvarg.ToInt64 + (i * System.Runtime.InteropServices.Marshal.SizeOf(GetType(ComVariant))))
                Dim boxedVariant = System.Runtime.InteropServices.Marshal.PtrToStructure(variantAdr, GetType(ComVariant))
                Dim [variant] = If(boxedVariant Is Nothing, New ComVariant, CType(boxedVariant, ComVariant))

                ' Dispatch arguments are wrapped in a ScriptObject tied to the current thread
                ' and synchronization context rather than converted by the runtime.
                If [variant].vt = System.Runtime.InteropServices.VarEnum.VT_DISPATCH Then
                    'could be a script object, or could be a LateBoundObject or some other
                    'legit object, from C#, Java, whatever.
                    args(args.Length - i - 1) = New ScriptObject([variant].pointerVal, True, Threading.SynchronizationContext.Current, Threading.Thread.CurrentThread.ManagedThreadId)
                Else
                    args(args.Length - i - 1) = System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(variantAdr)
                End If
            Next i

            ' Exceptions from the implementer fall to the catch blocks below and become
            ' HRESULTs. They do not cross into native code.
            Dim returnValue As Object = _implementer.InvokeMethod(methodName, args)

            ' 64-bit integers are passed back as doubles. Values above 2^53 lose precision:
            ' 9007199254740993 becomes 9007199254740992.
            If TypeOf returnValue Is Long OrElse TypeOf returnValue Is ULong Then
                returnValue = Convert.ToDouble(returnValue)
            End If

            If (pVarResult <> IntPtr.Zero) Then
                Dim comVar As New ComVariant
                ' A Nothing result leaves pVarResult as the caller supplied it.
                If returnValue IsNot Nothing Then
                    ' Wrappers go back as VT_DISPATCH. GetPointer has already AddRef'd, so the
                    ' caller owns that reference and must Release it.
                    If TypeOf returnValue Is IComDispatchWrapper Then
                        comVar.vt = System.Runtime.InteropServices.VarEnum.VT_DISPATCH
                        'AddRef the object on behalf of the caller.
                        comVar.pointerVal = CType(returnValue, IComDispatchWrapper).GetPointer()
                        ' fDeleteOld is False, so whatever pVarResult held before is
                        ' overwritten without being freed.
                        System.Runtime.InteropServices.Marshal.StructureToPtr(comVar, pVarResult, False)
                    Else
                        System.Runtime.InteropServices.Marshal.GetNativeVariantForObject(returnValue, pVarResult)
                    End If
                End If
            End If
        Catch ex As MissingMemberException
            ' A member the implementer cannot find is reported as missing rather than as a
            ' thrown exception.
            Return &H80020003 'DISP_E_MEMBERNOTFOUND
        Catch ex As Exception
            'Mainly we want to catch InvalidCastException, ArgumentException, MethodAccessException, InvalidOperationException
            'When the underlying object throws an unhandled exception, we capture it here.  
            FillExceptionIfNotNull(pExcepInfo, ex)
            ' Every other exception becomes DISP_E_EXCEPTION, with details in pExcepInfo when
            ' the caller supplied one.
            Return &H80020009 'DISP_E_EXCEPTION
        End Try
        Return rv
    End Function

    Private Sub FillExceptionIfNotNull(ByVal pExcepInfo As IntPtr, ByVal ex As Exception)
        ' Callers may pass no EXCEPINFO. Only the HRESULT reaches them then.
        If pExcepInfo = IntPtr.Zero Then Return
        If ex Is Nothing Then ex = New Exception
        ' The description carries ex.ToString, which includes the exception type, message and
        ' stack trace.
        System.Runtime.InteropServices.Marshal.StructureToPtr(New System.Runtime.InteropServices.ComTypes.EXCEPINFO With {.wCode = 1000, .bstrSource = "SilverlightHost", .bstrDescription = ex.ToString}, pExcepInfo, True)
    End Sub
#End Region

    ''' <summary>
    ''' The object starts with one reference, owned by the managed side and given up by
    ''' ManagedSideDispose.
    ''' </summary>
    Public Sub New(ByVal implementer As ILateBoundMethodCall)
        If implementer Is Nothing Then Throw New ArgumentNullException("implementer", "implementer is nothing.")
        ' A disposed implementer would leave the object unusable from the start.
        If implementer.IsDisposed Then Throw New ArgumentException("implementer is disposed.", "implementer")
        Me._implementer = implementer
        Me._referenceCount = 1

        'Initialize the IDispatch VTABLE.
        Me._vtable = New IDispatchVtbl
        Me._vtable.QueryInterface = AddressOf Me.QueryInterface
        Me._vtable.AddRef = AddressOf Me.AddRef
        Me._vtable.Release = AddressOf Me.Release
        Me._vtable.GetTypeInfoCount = AddressOf Me.GetTypeInfoCount
        Me._vtable.GetTypeInfo = AddressOf Me.GetTypeInfo
        Me._vtable.GetIDsOfNames = AddressOf Me.GetIDsOfNames
        Me._vtable.Invoke = AddressOf Me.Invoke
        '            | interface pointer |  ->  | vtable ptr  |  ->  | QueryInterface function pointer | 
        '                                         | AddRef            | 
        '                                         | Release           | 
        '                                         | GetTypeInfoCount  | 
        '                                         | GetTypeInfo       | 
        '                                         | GetIDsOfNames     | 
        '                                         | Invoke            (gone through unique entry point for dispIds)
        Me._objectPtr = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(8 * IntPtr.Size)
        ' One block holds both parts. Slot 0 points to slot 1, and slots 1 to 7 are the seven
        ' entries. On 64-bit that is 64 bytes, with the table at offset 8.
        Dim IDispatchVtblPtr As New IntPtr(Me._objectPtr.ToInt64 + IntPtr.Size)
        ' The interface pointer is the block itself, and its first word is the vtable pointer
        ' COM dereferences.
        System.Runtime.InteropServices.Marshal.WriteIntPtr(Me._objectPtr, 0, IDispatchVtblPtr)

        ' Slots must follow IDispatch order: the three IUnknown methods, then
        ' GetTypeInfoCount, GetTypeInfo, GetIDsOfNames and Invoke.
        System.Runtime.InteropServices.Marshal.WriteIntPtr(IDispatchVtblPtr, 0 * IntPtr.Size, System.Runtime.InteropServices.Marshal.GetFunctionPointerForDelegate(Me._vtable.QueryInterface))
        System.Runtime.InteropServices.Marshal.WriteIntPtr(IDispatchVtblPtr, 1 * IntPtr.Size, System.Runtime.InteropServices.Marshal.GetFunctionPointerForDelegate(Me._vtable.AddRef))
        System.Runtime.InteropServices.Marshal.WriteIntPtr(IDispatchVtblPtr, 2 * IntPtr.Size, System.Runtime.InteropServices.Marshal.GetFunctionPointerForDelegate(Me._vtable.Release))
        System.Runtime.InteropServices.Marshal.WriteIntPtr(IDispatchVtblPtr, 3 * IntPtr.Size, System.Runtime.InteropServices.Marshal.GetFunctionPointerForDelegate(Me._vtable.GetTypeInfoCount))
        System.Runtime.InteropServices.Marshal.WriteIntPtr(IDispatchVtblPtr, 4 * IntPtr.Size, System.Runtime.InteropServices.Marshal.GetFunctionPointerForDelegate(Me._vtable.GetTypeInfo))
        System.Runtime.InteropServices.Marshal.WriteIntPtr(IDispatchVtblPtr, 5 * IntPtr.Size, System.Runtime.InteropServices.Marshal.GetFunctionPointerForDelegate(Me._vtable.GetIDsOfNames))
        System.Runtime.InteropServices.Marshal.WriteIntPtr(IDispatchVtblPtr, 6 * IntPtr.Size, System.Runtime.InteropServices.Marshal.GetFunctionPointerForDelegate(Me._vtable.Invoke))
        ' Registered last, once the pointer and table are fully built.
        _instances.Add(Me)
    End Sub

    ''' <summary>
    ''' Drops the implementer and releases the reference held by the managed side, once.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ManagedSideDispose()
        If Me._implementer Is Nothing Then Return
        'this implementer should drop the only remaining reference.
        Me._implementer = Nothing
        ' This releases the reference taken in the constructor. If script holds none, the
        ' block is freed right here.
        Me.Release(Me._objectPtr)
    End Sub

    Private Sub CheckDisposed()
        ' Either a freed block or a dropped implementer counts as disposed for the public
        ' members.
        If (Me._objectPtr = IntPtr.Zero) OrElse (Me._implementer Is Nothing) Then
            Throw New ObjectDisposedException(Me.GetType.Name)

        End If
    End Sub

    ''' <summary>
    ''' COM reference counting.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddRef() As UInteger Implements IComDispatchWrapper.AddRef
        Me.CheckDisposed()
        Return Me.AddRef(Me._objectPtr)
    End Function

    ''' <summary>
    ''' Get the native pointer to the object.
    ''' </summary>
    ''' <returns>Pointer to the IUnknown for this object.  
    ''' </returns>
    ''' <remarks>Calls AddRef to increment the reference count on the object, in preparation for transfer over the boundary.</remarks>
    Public Function GetPointer() As IntPtr Implements IComDispatchWrapper.GetPointer
        Me.CheckDisposed()
        ' The caller receives a counted reference and is responsible for the matching Release.
        Me.AddRef()
        Return Me._objectPtr
    End Function

    ''' <summary>
    ''' Get the native pointer to the object.
    ''' </summary>
    ''' <returns>Pointer to the IUnknown for this object.</returns>
    ''' <remarks>Does not call AddRef to increment the reference count on the object.
    ''' Just don't call Release on this object yourself, or you'll reduce the reference count by one too many.</remarks>
    Public Function GetPointerNoAddRef() As IntPtr Implements IComDispatchWrapper.GetPointerNoAddRef
        ' No count change here. The pointer stays valid only while some other reference keeps
        ' the object alive.
        Me.CheckDisposed()
        Return Me._objectPtr
    End Function

    ''' <summary>
    ''' COM reference counting.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Release() As UInteger Implements IComDispatchWrapper.Release
        Me.CheckDisposed()
        Return Me.Release(Me._objectPtr)
    End Function
End Class
