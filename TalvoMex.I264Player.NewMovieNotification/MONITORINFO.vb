' Lays out the monitor bounds, the work area and the flags in sequence so the structure matches
' the Win32 MONITORINFO layout for interop.
Imports System.Runtime.InteropServices

<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode, Pack:=4)>
Public Structure MONITORINFO
    Friend cbSize As Integer
    Friend rcMonitor As RECT
    Friend rcWork As RECT
    Friend dwFlags As Integer
End Structure
