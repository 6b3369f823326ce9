Imports System.Runtime.InteropServices

''' <summary>
''' The Win32 RECT that MONITORINFO holds: edges in screen pixels, right and bottom exclusive.
''' </summary>
<StructLayout(LayoutKind.Sequential)>
Public Structure RECT
    Public left As Integer
    Public top As Integer
    Public right As Integer
    Public bottom As Integer
End Structure
