Imports System.Runtime.InteropServices

''' <summary>
''' The wFlags of IDispatch::Invoke.
''' </summary>
<Flags()> _
Public Enum DispatchInvokeFlags As UShort
    DISPATCH_METHOD = 1
    DISPATCH_PROPERTYGET = 2
    DISPATCH_PROPERTYPUT = 4
    DISPATCH_PROPERTYPUTREF = 8
End Enum

''' <summary>
''' The native VARIANT: the type tag, three reserved words, then the value. The value union is two
''' pointers wide (its largest member is a record: pointer and IRecordInfo), so a VARIANT takes 16
''' bytes in a 32-bit process and 24 in a 64-bit one. Marshal.SizeOf(GetType(ComVariant)) gives
''' the stride of a VARIANT array.
''' </summary>
<StructLayout(LayoutKind.Sequential)> _
Public Structure ComVariant
    Public vt As UShort
    Public wReserved1 As UShort
    Public wReserved2 As UShort
    Public wReserved3 As UShort
    ''' <summary>The interface pointer of a VT_DISPATCH or VT_UNKNOWN.</summary>
    Public pointerVal As IntPtr
    Public recordInfo As IntPtr
End Structure
