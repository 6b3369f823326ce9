' Finds the current process's main window and returns it as an IWin32Window. GetMainWindow
' revalidates the cached wrapper on every call and searches again when there is none or its handle
' no longer names a window. Outside Mono, the search reads Process.MainWindowHandle after a
' Refresh. On Mono, Finder enumerates top-level windows through user32 and takes the first
' visible, unowned one whose owning process matches. A wrapper that has once been found invalid
' stays invalid, so a stale handle is replaced rather than revived.
Imports System
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Windows.Forms

Friend NotInheritable Class MainWindowFinder
	Private Shared _mainWindow As WindowWrapper
	''' <summary>
	''' Captured once and refreshed before each read.
	''' </summary>
	Private Shared _currentProcess As Process = Process.GetCurrentProcess
	Private Shared ReadOnly _instance As New MainWindowFinder()

	Private Sub New()
	End Sub

	Public Shared Function GetMainWindow() As IWin32Window
		RefreshMainWindowState()
		Return _mainWindow
	End Function

	Private Shared Sub RefreshMainWindowState()
		' A still-valid cached window is returned without searching.
		If _mainWindow IsNot Nothing Then
			If _mainWindow.IsValid Then
				Return
			Else
				_mainWindow = Nothing
			End If
		End If

		Dim handle As IntPtr
		' Outside Mono the process is refreshed first, because Process caches MainWindowHandle
		' after its first read.
		If (Not Utils.IsRunningOnMono) Then
			' On Windows
			_currentProcess.Refresh()
			handle = _currentProcess.MainWindowHandle
		Else
			' On Mono
			Dim finder = New Finder()
			handle = finder.FindMainWindow(_currentProcess.Id)
		End If

		' A zero handle leaves _mainWindow as Nothing, which GetMainWindow then returns.
		If (Not handle = IntPtr.Zero) Then
			_mainWindow = New WindowWrapper(handle)
		End If

		' The window may have closed between lookup and wrapping.
		If (_mainWindow IsNot Nothing AndAlso Not _mainWindow.IsValid) Then
			_mainWindow = Nothing
		End If
	End Sub

	Private Class WindowWrapper
		Implements IWin32Window

		<DllImport("user32.dll", EntryPoint:="IsWindow", CharSet:=System.Runtime.InteropServices.CharSet.Auto, ExactSpelling:=True)>
		Public Shared Function IsWindow(ByVal hWnd As HandleRef) As Boolean
		End Function

		Public ReadOnly Property Handle() As IntPtr Implements IWin32Window.Handle
			Get
				Return _handle
			End Get
		End Property

		Private _handle As IntPtr
		Private _isValid As Boolean

		''' <summary>
		''' IsWindow is only called while the handle is still considered valid; once it fails, the
		''' result stays False.
		''' </summary>
		Public ReadOnly Property IsValid() As Boolean
			Get
				If _isValid Then
					_isValid = IsWindow(New HandleRef(Nothing, Handle))
				End If

				Return _isValid
			End Get
		End Property

		Public Sub New(ByVal handle As IntPtr)
			_handle = handle
			' A zero handle starts out invalid, so IsWindow is never called for it.
			_isValid = Not (handle = IntPtr.Zero)
		End Sub

	End Class

	Private Class Finder

		''' <summary>
		''' Set by the callback during EnumWindows and read after it returns.
		''' </summary>
		Private bestHandle As IntPtr
		Private processId As Integer
		Private Delegate Function EnumThreadWindowsCallback(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As Boolean

		Private Class NativeMethods
			<DllImport("user32.dll", EntryPoint:="GetWindowThreadProcessId", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Auto)>
			Public Shared Function GetWindowThreadProcessId(ByVal handle As HandleRef, <Out()> ByRef processId As Integer) As Integer
			End Function

			<DllImport("user32.dll", EntryPoint:="GetWindow", CharSet:=System.Runtime.InteropServices.CharSet.Auto, ExactSpelling:=True)>
			Public Shared Function GetWindow(ByVal hWnd As HandleRef, ByVal uCmd As Integer) As IntPtr
			End Function

			<DllImport("user32.dll", EntryPoint:="EnumWindows", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Auto)> _
			Public Shared Function EnumWindows(ByVal callback As EnumThreadWindowsCallback, ByVal extraData As IntPtr) As Boolean
			End Function

			<DllImport("user32.dll", EntryPoint:="IsWindowVisible", CharSet:=System.Runtime.InteropServices.CharSet.Auto)> _
			Public Shared Function IsWindowVisible(ByVal hWnd As HandleRef) As Boolean
			End Function
		End Class

		''' <summary>
		''' Returning False stops EnumWindows at the first match; True continues to the next window.
		''' </summary>
		Public Function EnumWindowsCallback(ByVal handle As IntPtr, ByVal extraParameter As IntPtr) As Boolean
			Dim windowProcessId As Integer
			NativeMethods.GetWindowThreadProcessId(New HandleRef(Me, handle), windowProcessId)
			If windowProcessId = processId AndAlso IsMainWindow(handle) Then
				bestHandle = handle
				Return False
			End If

			Return True
		End Function

		Public Function FindMainWindow(ByVal processId As Integer) As IntPtr
			bestHandle = IntPtr.Zero
			Me.processId = processId

			Dim callback As New EnumThreadWindowsCallback(AddressOf EnumWindowsCallback)
			NativeMethods.EnumWindows(callback, IntPtr.Zero)
			' Keeps the delegate from being collected while native code may still call it during
			' EnumWindows.
			GC.KeepAlive(callback)

			Return bestHandle
		End Function

		Private Function IsMainWindow(ByVal handle As IntPtr) As Boolean
			' uCmd 4 is GW_OWNER, so a window counts as main when it has no owner window and is
			' visible.
			Return Not (NativeMethods.GetWindow(New HandleRef(Me, handle), 4) <> (IntPtr.Zero)) AndAlso NativeMethods.IsWindowVisible(New HandleRef(Me, handle))
		End Function
	End Class
End Class
