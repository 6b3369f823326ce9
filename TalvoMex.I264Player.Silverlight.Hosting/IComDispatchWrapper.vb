''' <summary>
''' A managed object that script reaches through a native IDispatch pointer, with COM reference
''' counting on that pointer.
''' </summary>
Public Interface IComDispatchWrapper
    Function AddRef() As UInteger

    ''' <summary>
    ''' AddRefs on behalf of the caller, who must Release the pointer.
    ''' </summary>
    Function GetPointer() As IntPtr

    Function GetPointerNoAddRef() As IntPtr

    Function Release() As UInteger
End Interface
