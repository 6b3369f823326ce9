Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' The Windows API the front end calls (user32, kernel32, shell32). These entry points exist on
''' Windows only; callers take another way elsewhere.
''' </summary>
Friend NotInheritable Class NativeMethods

    ''' <summary>
    ''' Only shared members, so no instance can be made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' After the capture is released, posting WM_NCLBUTTONDOWN with one of the HT codes below as
    ''' wParam makes Windows handle the press as one on that caption, edge or corner.
    ''' </summary>
    <DllImport("user32.dll")> _
    Public Shared Function ReleaseCapture() As Boolean
    End Function

    ''' <summary>
    ''' Queues the message and returns without waiting for it to be handled. HandleRef keeps the
    ''' owning object alive during the call.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Auto)> _
    Public Shared Function PostMessage(ByVal hWnd As HandleRef, ByVal msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' With SWP_NOSIZE Or SWP_NOMOVE only the z-order changes, so x, y, cx and cy are ignored.
    ''' SWP_NOACTIVATE leaves activation where it is.
    ''' </summary>
    <DllImport("user32.dll")> _
    Public Shared Function SetWindowPos(ByVal hWnd As HandleRef, ByVal hWndInsertAfter As HandleRef, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal flags As SetWindowPosFlags) As Boolean
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto)> _
    Public Shared Function SystemParametersInfo(ByVal action As Integer, ByVal param As Integer, ByVal pvParam As IntPtr, ByVal winIni As Integer) As Integer
    End Function

    ''' <summary>
    ''' Returns the previous state, or zero on failure. ES_CONTINUOUS Or ES_DISPLAY_REQUIRED
    ''' (&amp;H80000002) keeps the display on until a later call with ES_CONTINUOUS alone.
    ''' </summary>
    <DllImport("kernel32.dll")> _
    Public Shared Function SetThreadExecutionState(ByVal flags As EXECUTION_STATE) As EXECUTION_STATE
    End Function

    ''' <summary>
    ''' An accepting window receives WM_DROPFILES, whose wParam is the hDrop handle used below.
    ''' </summary>
    <DllImport("shell32.dll")> _
    Public Shared Sub DragAcceptFiles(ByVal hWnd As IntPtr, ByVal accept As Boolean)
    End Sub

    ''' <summary>
    ''' Index &amp;HFFFFFFFF returns the file count. A Nothing buffer returns the name's length
    ''' without its terminator, so size must be that length plus one.
    ''' </summary>
    <DllImport("shell32.dll", CharSet:=CharSet.Unicode)> _
    Public Shared Function DragQueryFile(ByVal hDrop As IntPtr, ByVal index As UInteger, ByVal fileName As StringBuilder, ByVal size As Integer) As UInteger
    End Function

    ''' <summary>
    ''' Frees hDrop; it must come after every DragQueryFile on that handle.
    ''' </summary>
    <DllImport("shell32.dll")> _
    Public Shared Sub DragFinish(ByVal hDrop As IntPtr)
    End Sub
End Class

Friend NotInheritable Class NativeConstants

    Private Sub New()
    End Sub

    ' Hit-test codes of a non-client button press: the caption and the frame's edges and corners.
    Public Const HTCAPTION As UInteger = 2
    Public Const HTLEFT As UInteger = 10
    Public Const HTRIGHT As UInteger = 11
    Public Const HTTOP As UInteger = 12
    Public Const HTTOPLEFT As UInteger = 13
    Public Const HTTOPRIGHT As UInteger = 14
    Public Const HTBOTTOM As UInteger = 15
    Public Const HTBOTTOMLEFT As UInteger = 16
    Public Const HTBOTTOMRIGHT As UInteger = 17

    ' Flags of a mouse message's wParam.
    Public Const MK_LBUTTON As Integer = &H1
    Public Const MK_RBUTTON As Integer = &H2
    Public Const MK_SHIFT As Integer = &H4
    Public Const MK_CONTROL As Integer = &H8
    Public Const MK_MBUTTON As Integer = &H10
    Public Const MK_XBUTTON1 As Integer = &H20
    Public Const MK_XBUTTON2 As Integer = &H40

    Public Const WM_LBUTTONDOWN As Integer = &H201
    Public Const WM_LBUTTONUP As Integer = &H202
    Public Const WM_RBUTTONDOWN As Integer = &H204
    Public Const WM_RBUTTONUP As Integer = &H205
    Public Const WM_MBUTTONDOWN As Integer = &H207
    Public Const WM_MBUTTONUP As Integer = &H208
    Public Const WM_XBUTTONDOWN As Integer = &H20B
    Public Const WM_XBUTTONUP As Integer = &H20C
End Class

Friend Enum NativeMessages
    WM_NCLBUTTONDOWN = &HA1
    WM_DROPFILES = &H233
End Enum

<Flags()> _
Friend Enum SetWindowPosFlags As UInteger
    SWP_NOSIZE = &H1
    SWP_NOMOVE = &H2
    SWP_NOACTIVATE = &H10
End Enum

<Flags()> _
Friend Enum EXECUTION_STATE As UInteger
    ES_SYSTEM_REQUIRED = &H1
    ES_DISPLAY_REQUIRED = &H2
    ''' <summary>
    ''' Without the UI suffix, &amp;H80000000 is a negative Integer and does not fit this UInteger
    ''' enum.
    ''' </summary>
    ES_CONTINUOUS = &H80000000UI
End Enum
