' Wraps an external player executable, launched from the directory of the executing assembly with
' a command line built from the stored player configuration. It drives the player through
' redirected standard input and parses its standard output. The asynchronous stream reader
' delivers output lines, and status lines, ID_ lines, ANS_ lines and all other lines are each
' raised as their own event on thread-pool threads; ID_ pairs are also kept in a dictionary.
' QueryProperty sends a get_property command and blocks on an AutoResetEvent, which the ANS_
' parsing sets when the answered key matches the one wanted. A hot swap reads the current position
' and path, offers a fresh instance to HotSwapped subscribers and starts it at the same spot,
' sharing the ID dictionary. Before the class is first used, the shared constructor kills leftover
' player processes whose parent cannot be resolved or has this host's process name.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.Win32.SafeHandles
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Configuration
Imports System.Reflection

''' <summary>
''' An instance can take commands only after StartMPlayer succeeds, because the standard input
''' writer is created there; StopMPlayer clears it again.
''' </summary>
Friend Class MplayerProcess
	Inherits LoggableClass
	Implements IDisposable
	#Region "Constants"
	''' <summary>
	''' Launched from the executing assembly's directory; its name without extension is matched
	''' against running process names when abandoned players are killed, e.g. "i264core.exe" is
	''' compared as "i264core".
	''' </summary>
	Friend Const MPLAYER_FILENAME As String = "i264core.exe"

	''' <summary>
	''' Tried in order under %SystemRoot%\Fonts, and the first file that exists becomes the -subfont
	''' argument, so earlier entries take precedence.
	''' </summary>
	Private Shared ReadOnly _fallbackFonts As String() = New String() _
		{
			"SimHei.ttf",
			"arialuni.ttf",
			"arial.ttf"
		}

	#End Region

	#Region "Native Methods"
	''' <summary>
	''' Toolhelp declarations, used only by GetParentProcess to read a process's parent id from a
	''' process snapshot.
	''' </summary>
	Private NotInheritable Class Native
		<DllImport("kernel32", SetLastError := True, CharSet := CharSet.Auto)> _
		Public Shared Function CreateToolhelp32Snapshot(<[In]> ByVal dwFlags As UInteger, <[In]> ByVal th32ProcessID As UInteger) As IntPtr
		End Function

		''' <summary>
		''' Laid out to match the Win32 entry record; dwSize must hold the marshalled size before
		''' Process32First is called, which GetParentProcess sets.
		''' </summary>
		<StructLayout(LayoutKind.Sequential, CharSet := CharSet.Auto)> _
		Public Structure PROCESSENTRY32
			Public Const MAX_PATH As Integer = 260
			Friend dwSize As UInteger
			Friend cntUsage As UInteger
			Friend th32ProcessID As UInteger
			Friend th32DefaultHeapID As IntPtr
			Friend th32ModuleID As UInteger
			Friend cntThreads As UInteger
			Friend th32ParentProcessID As UInteger
			Friend pcPriClassBase As Integer
			Friend dwFlags As UInteger
			<MarshalAs(UnmanagedType.ByValTStr, SizeConst := MAX_PATH)> _
			Friend szExeFile As String
		End Structure

		<Flags> _
		Public Enum SnapshotFlags As UInteger
			HeapList = &H1
			''' <summary>
			''' Only this flag is passed when the snapshot is taken, so the snapshot lists processes
			''' and nothing else.
			''' </summary>
			Process = &H2
			Thread = &H4
			[Module] = &H8
			Module32 = &H10
			Inherit = &H80000000UI
			All = &H1F
		End Enum

		<DllImport("kernel32", SetLastError := True, CharSet := CharSet.Auto)> _
		Public Shared Function Process32First(<[In]> ByVal hSnapshot As IntPtr, ByRef lppe As PROCESSENTRY32) As Boolean
		End Function

		<DllImport("kernel32", SetLastError := True, CharSet := CharSet.Auto)> _
		Public Shared Function Process32Next(<[In]> ByVal hSnapshot As IntPtr, ByRef lppe As PROCESSENTRY32) As Boolean
		End Function
	End Class
	#End Region

	#Region "Constructors"
	''' <summary>
	''' Initializes a new instance of <see cref="MplayerProcess" />.
	''' </summary>
	''' <param name="ownerWindow">The <see cref="Control" /> who owns MPlayer's video output.</param>
	''' <param name="url">The URL of the media asset. Can be a file name or a web address.</param>
	''' <param name="startPosition">The start position in seconds.</param>
	Private Sub New(ByVal ownerWindow As Control, ByVal url As String, ByVal startPosition As Double, ByVal additionalArguments As String)
		' Both checks run before any field is assigned, so a rejected call starts no process.
		If ownerWindow Is Nothing Then
			Throw New ArgumentNullException("ownerWindow", "ownerWindow is null.")
		End If

		If String.IsNullOrEmpty(url) Then
			Throw New ArgumentException("url is null or empty.", "url")
		End If

		_ownerWindow = ownerWindow
		' StartMPlayer can return without starting anything when the owner window has no usable
		' handle, leaving Process and the writer as Nothing, so later SendCommand calls throw.
		Me.StartMPlayer(ownerWindow, url, startPosition, additionalArguments)
	End Sub

	''' <summary>
	''' Used by DoHotSwap: the instance has no process until StartMPlayer is called on it, or it is
	''' disposed unstarted.
	''' </summary>
	Private Sub New(ByVal ownerWindow As Control)
		_ownerWindow = ownerWindow
	End Sub

	''' <summary>
	''' Initializes a new instance of <see cref="MplayerProcess" />.
	''' </summary>
	''' <param name="ownerWindow">The <see cref="Control" /> who owns MPlayer's video output.</param>
	''' <param name="url">The URL of the media asset. Can be a file name or a web address.</param>
	''' <param name="startPosition">The start position in seconds.</param>
	Public Sub New(ByVal ownerWindow As Control, ByVal url As String, ByVal startPosition As Double)
		' Passes an empty extra-argument string, so the command line only gets a spare space
		' before the quoted URL.
		Me.New(ownerWindow, url, startPosition, String.Empty)
	End Sub

	#End Region

	#Region "Events"
	''' <summary>
	''' Occurs when an ANS message is received.
	''' </summary>
	Public Event ANSReceived As EventHandler(Of AnswerReceivedEventArgs)

	''' <summary>
	''' Occurs when MPlayer is exited exceptionally (e.g. crashed).
	''' </summary>
	Public Event ExceptionallyExited As EventHandler(Of ExceptionallyExitedEventArgs)

	''' <summary>
	''' Occurs when the <see cref="MplayerProcess" /> is hot-swapped to another instance.
	''' </summary>
	Public Event HotSwapped As EventHandler(Of HotSwapEventArgs)

	''' <summary>
	''' Occurs when the <see cref="MplayerProcess" /> is about to be hot-swapped to another instance.
	''' </summary>
	Public Event HotSwapping As EventHandler(Of CancelEventArgs)

	''' <summary>
	''' Occurs when an ID message is received.
	''' </summary>
	Public Event IDReceived As EventHandler(Of IdReceivedEventArgs)

	''' <summary>
	''' Occurs when a status line is received.
	''' </summary>
	Public Event StatusLineReceived As EventHandler(Of StatusLineReceivedEventArgs)

	''' <summary>
	''' Occurs when uncategorized data is received from STDOUT.
	''' </summary>
	Public Event UncategorizedStdOutDataReceived As EventHandler(Of StandardStreamDataReceivedEventArgs)

	#End Region

	#Region "Data Members"
	''' <summary>
	''' Compared with each ANS_ key by PreProcessANSMessage and cleared once matched, so a repeated
	''' answer is not taken as the reply to a later query.
	''' </summary>
	Private _ansKeyWanted As String
	''' <summary>
	''' Set on the stdout reader thread and awaited in QueryProperty; auto-reset, so each Set
	''' releases a single wait.
	''' </summary>
	Private _ansReceivedEvent As New AutoResetEvent(False)
	''' <summary>
	''' Written on the reader thread before the event is set, and read by QueryProperty only after
	''' its wait returns.
	''' </summary>
	Private _ansValue As String
	Private WithEvents _standardStreamReader As StandardStreamAsyncReader
	Private WithEvents _cacheBuilder As FontConfigCacheBuilder
	Private _mplayerProcess As Process
	Private _standardInput As StreamWriter
	Private _ownerWindow As Control
	''' <summary>
	''' Serialises QueryProperty callers, so only one key is awaited at a time.
	''' </summary>
	Private _queryPropertyLock As New Object
	Private disposedValue As Boolean = False
	''' <summary>
	''' DoHotSwap hands this same object to the new instance, so the entries carry across swaps.
	''' </summary>
	Private _idEntries As New Dictionary(Of String, String)
	Private ReadOnly _syncRoot As New Object

	#End Region

	#Region "Properties"
	''' <summary>
	''' Gets the collection for ID_ entries.
	''' </summary>
	Public ReadOnly Property IdEntries() As Dictionary(Of String, String)
		Get
			Return _idEntries
		End Get
	End Property

	''' <summary>
	''' Gets the MPlayer <see cref="Process" /> object.
	''' </summary>
	Public ReadOnly Property Process() As Process
		Get
			Return _mplayerProcess
		End Get
	End Property

	Public ReadOnly Property IsStarted As Boolean
		Get
			' False when no process was started, for example when the owner window had no handle,
			' and also after the process has exited.
			Return Not (Me.Process Is Nothing OrElse Me.Process.HasExited)
		End Get
	End Property
	#End Region

	#Region "IDisposable Members"
	''' <summary>
	''' Releases the resources used by <see cref="MplayerProcess" />.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
	#End Region

	#Region "Methods"
	''' <summary>
	''' Queries the value of a property.
	''' </summary>
	''' <param name="name">The name of the property.</param>
	''' <returns>The value of the property.</returns>
	Public Function QueryProperty(ByVal name As String) As String
		Log.DebugFormat("Querying property: {0}", name)

		' The expected value: ANS_{name}=((value))
		' From light to heavy: The query must be locked first, than the mplayer.
		SyncLock _queryPropertyLock
			' Clears a signal left by an answer that arrived after an earlier wait had already
			' timed out.
			_ansReceivedEvent.Reset()
			' Set before the command is sent; otherwise a fast reply could be compared with a
			' stale key and ignored.
			_ansKeyWanted = name
			' The pausing_keep_force prefix keeps the player's pause state unchanged while the
			' property is read.
			SendCommand("pausing_keep_force get_property {0}", name)
			Me.SendCommand("")

			' Waits 3 seconds. On timeout the thread lowers its priority one level, pauses about
			' 200 ms, restores the priority and resends the query once for another 3 seconds, so
			' failure takes a little over 6 seconds.
			If _ansReceivedEvent.WaitOne(3000, False) = False Then
				' Naive GUI freeze detection and resolve...
				' It can resolve indefinite hung when playing online streams.
				' (without this mechanism you must reselect the url when this occured)
				Dim currentPriority As ThreadPriority = Thread.CurrentThread.Priority

				If currentPriority > ThreadPriority.Lowest Then
					' Steps down exactly one level, e.g. Normal becomes BelowNormal; a thread
					' already at Lowest keeps its priority.
					Thread.CurrentThread.Priority = CType(currentPriority - 1, ThreadPriority)
				End If

				Thread.Sleep(100)
				Thread.CurrentThread.Join(100)
				Thread.CurrentThread.Priority = currentPriority

				SendCommand("pausing_keep_force get_property {0}", name)

				If _ansReceivedEvent.WaitOne(3000, False) = False Then
					Log.ErrorFormat("Property {0} doesn't exist", name)
					Throw New InvalidOperationException(String.Format("Property {0} doesn't exist", name))
				End If
			End If

			' Read inside the lock so the next query cannot overwrite the answer first.
			Return _ansValue
		End SyncLock
	End Function

	''' <summary>
	''' Sends a command to the MPlayer process.
	''' </summary>
	''' <param name="command">The command to send to the MPlayer process.</param>
	''' <exception cref="InvalidOperationException">The MPlayer process is not started.</exception>
	''' <remarks>This method does NOT add a LF to the command.</remarks>
	Public Sub SendCommand(ByVal command As String)
		' Throws InvalidOperationException when no process was started or after StopMPlayer has
		' cleared the writer.
		Me.CheckMPlayerProcess()
		Log.DebugFormat("Sending command: {0}", command)

		' Locking the writer serialises text commands with SendRawData, so commands and raw bytes
		' never interleave.
		SyncLock _standardInput
			' WriteLine ends the command with the LF set as NewLine in StartMPlayer, and AutoFlush
			' sends it at once.
			_standardInput.WriteLine(command)

		End SyncLock
	End Sub

	''' <summary>
	''' Sends raw data to the MPlayer process.
	''' </summary>
	''' <param name="data">An array of <see cref="Byte" /> that will be written to MPlayer standard input stream.</param>
	Public Sub SendRawData(ByVal data As Byte())
		' An empty array is rejected as well as Nothing.
		If data Is Nothing OrElse data.Length = 0 Then
			Throw New ArgumentException("data is null or empty.", "data")
		End If

		' Bytes are logged as hyphen-separated hex, e.g. {1, 255} logs as 01-FF.
		Log.DebugFormat("Sending data: {0}", BitConverter.ToString(data))

		SyncLock _standardInput
			' Pending text is flushed first so the bytes land after earlier commands; writing to
			' the base stream skips the UTF-8 encoder.
			_standardInput.Flush()
			_standardInput.BaseStream.Write(data, 0, data.Length)
			_standardInput.BaseStream.Flush()

		End SyncLock
	End Sub

	#End Region

	#Region "Internal Methods"
	''' <summary>
	''' Forces to stop MPlayer.
	''' </summary>
	Friend Sub ForceStop()
		' The force flag makes StopMPlayer kill the process after its mute attempt instead of
		' sending quit.
		Me.StopMPlayer(True)
	End Sub
	#End Region

	#Region "Protected Methods"
	''' <summary>
	''' Releases the resources used by <see cref="MplayerProcess" />.
	''' </summary>
	''' <param name="disposing">True if and only if the method is called with <see cref="Dispose()" />.</param>
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		' Only an explicit Dispose releases anything; with disposing False the instance is just
		' marked as disposed.
		If Not Me.disposedValue AndAlso disposing Then
			Log.Debug("Disposing")

			If _cacheBuilder IsNot Nothing Then
				' Clearing the WithEvents field before disposing detaches the BuildComplete
				' handler, so the builder cannot trigger a hot swap during disposal.
				Dim cacheBuilder As FontConfigCacheBuilder = _cacheBuilder
				_cacheBuilder = Nothing
				cacheBuilder.Dispose()
			End If

			If _mplayerProcess IsNot Nothing Then
				' Graceful stop: StopMPlayer sends quit and kills the process only if it has not
				' exited within 5 seconds.
				Me.StopMPlayer(False)
			End If
		End If
		Me.disposedValue = True
	End Sub

	''' <summary>
	''' Attached to Process.Exited in StartMPlayer. StopMPlayer detaches it before a deliberate
	''' stop, so only exits it did not cause raise ExceptionallyExited.
	''' </summary>
	Protected Sub OnMPlayerExceptionallyExited(ByVal sender As Object, ByVal e As EventArgs)
		Dim exitReason As String = String.Empty
		Dim signalStr As String = String.Empty
		' A missing key makes TryGetValue set the string to Nothing, so the event can receive
		' Nothing rather than an empty string.
		_idEntries.TryGetValue("EXIT", exitReason)
		_idEntries.TryGetValue("SIGNAL", signalStr)

		RaiseEvent ExceptionallyExited(Me, New ExceptionallyExitedEventArgs(_mplayerProcess.ExitCode, exitReason, signalStr))
	End Sub

	Protected Sub OnStdErrDataReceived(ByVal sender As Object, ByVal e As StandardStreamDataReceivedEventArgs) Handles _standardStreamReader.StdErrDataReceived
		' A Nothing line marks the end of the stream.
		If e.Data Is Nothing Then
			Log.DebugFormat("STDERR is closing")
			Return
		End If

		Log.DebugFormat("STDERR: {0}", e.Data)
	End Sub

	Protected Sub OnStdOutDataReceived(ByVal sender As Object, ByVal e As StandardStreamDataReceivedEventArgs) Handles _standardStreamReader.StdOutDataReceived
		If e.Data Is Nothing Then
			Log.DebugFormat("STDOUT is closing")
			Return
		End If

		' Status lines are tested first and go out without being logged.
		Dim statusMatch As Match = MPlayerCore.StatusLineRegex.Match(e.Data)

		If statusMatch.Success Then
			' Events are queued to thread-pool threads, so subscribers never block the reader but
			' may run concurrently or out of order.
			ThreadPool.QueueUserWorkItem(AddressOf OnStatusLineReceived, statusMatch)
			Return
		End If

		Log.DebugFormat("STDOUT: {0}", e.Data)

		If e.Data.StartsWith("ID_") Then
			Dim idArgs As New IdReceivedEventArgs(e.Data)
			Dim localIdEntries As Dictionary(Of String, String) = _idEntries

			If localIdEntries IsNot Nothing Then
				Log.DebugFormat("Setting ID entry, key={0}, value={1}", idArgs.Key, idArgs.Value)

				' Writes lock the dictionary object itself; IdEntries hands out the same object
				' with no lock taken.
				SyncLock localIdEntries
					localIdEntries(idArgs.Key) = idArgs.Value
				End SyncLock
			End If

			ThreadPool.QueueUserWorkItem(AddressOf OnIDReceived, idArgs)
		ElseIf e.Data.StartsWith("ANS_") Then
			' PreProcessANSMessage runs here on the reader thread, so a waiting QueryProperty is
			' released before ANSReceived is even queued.
			ThreadPool.QueueUserWorkItem(AddressOf OnANSReceived, PreProcessANSMessage(e.Data))
		Else
			' The reader's own event args are forwarded unchanged.
			ThreadPool.QueueUserWorkItem(AddressOf OnUncategorizedStdOutDataReceived, e)
		End If
	End Sub

	Protected Sub OnUncategorizedStdOutDataReceived(ByVal state As Object)
		Dim args As StandardStreamDataReceivedEventArgs = TryCast(state, StandardStreamDataReceivedEventArgs)
		RaiseEvent UncategorizedStdOutDataReceived(Me, args)
	End Sub

	#End Region

	#Region "Public Methods"
	''' <summary>
	''' Hot-swaps <see cref="MplayerProcess" /> to another instance.
	''' </summary>
	Public Sub DoHotSwap()
		' Does nothing without a process, and HotSwapping subscribers can cancel before any query
		' is sent.
		If _mplayerProcess IsNot Nothing Then
			Dim cancelArgs As New CancelEventArgs()
			RaiseEvent HotSwapping(Me, cancelArgs)

			If cancelArgs.Cancel Then
				Return
			End If

			Dim currentPosition As String
			Dim currentFileName As String

			' Retries once a second until both queries succeed or the process is gone or has
			' exited; each failed QueryProperty can itself take over 6 seconds.
			While True
				If _mplayerProcess Is Nothing Then
					Return
				End If

				If _mplayerProcess.HasExited Then
					Return
				End If

				Try
					currentPosition = Me.QueryProperty("time_pos")
					currentFileName = Me.QueryProperty("path")
					Exit While
				Catch ex As Exception
					System.Threading.Thread.Sleep(1000)
				End Try
			End While

			Dim newMplayer As New MplayerProcess(_ownerWindow)
			' The dictionary object is shared, not copied, so both instances write into it.
			newMplayer._idEntries = _idEntries

			Dim hotSwapArgs As New HotSwapEventArgs(newMplayer)
			RaiseEvent HotSwapped(Me, hotSwapArgs)

			' A HotSwapped subscriber sets Processed when it takes the new instance; otherwise the
			' new instance is disposed unstarted. This method never stops the old process.
			If hotSwapArgs.Processed Then
				' time_pos is parsed with invariant culture, e.g. "12.5" becomes 12.5 and the new
				' player starts with -ss 12.5.
				newMplayer.StartMPlayer(_ownerWindow, currentFileName, Double.Parse(currentPosition, Globalization.CultureInfo.InvariantCulture), "")
			Else
				newMplayer.Dispose()
			End If
		End If
	End Sub
	#End Region

	''' <summary>
	''' After the font cache is built, profiles are merged and the player is relaunched through
	''' DoHotSwap, which reads the configuration again in StartMPlayer.
	''' </summary>
	Private Sub _cacheBuilder_BuildComplete(ByVal sender As Object, ByVal e As EventArgs) Handles _cacheBuilder.BuildComplete
		Log.Info("Completed building font cache.")
		ConfigurationManager.MergeProfiles()
		Me.DoHotSwap()
	End Sub

	''' <summary>
	''' Tests the writer rather than the process, because the writer exists only between a
	''' successful StartMPlayer and StopMPlayer.
	''' </summary>
	Private Sub CheckMPlayerProcess()
		If _standardInput Is Nothing Then
			Dim message As String = "Unable to send command because mplayer is not started."
			Log.Warn(message)
			Throw New InvalidOperationException(message)
		End If
	End Sub

	''' <summary>
	''' Errors from Process.Dispose are swallowed so the reader is still disposed and both fields
	''' are cleared.
	''' </summary>
	Private Sub DisposeMPlayerProcess()
		If _mplayerProcess IsNot Nothing Then
			Try
				_mplayerProcess.Dispose()
			Catch ex As Exception
			End Try

			_mplayerProcess = Nothing
		End If

		If _standardStreamReader Is Nothing = False Then
			_standardStreamReader.Dispose()
			' Setting the WithEvents field to Nothing also detaches the stdout and stderr
			' handlers.
			_standardStreamReader = Nothing
		End If
	End Sub

	''' <summary>
	''' Returns an empty string when no listed font exists, and StartMPlayer then passes -subfont
	''' "".
	''' </summary>
	Private Function GetFallbackFontPath() As String
		Dim fontPath As String = Nothing
		' Expands to the Windows directory, e.g. C:\Windows gives C:\Windows\Fonts.
		Dim fontDirectoryPath As String = Environment.ExpandEnvironmentVariables("%SystemRoot%\Fonts")

		For Each fontFileName As String In _fallbackFonts
			fontPath = Path.Combine(fontDirectoryPath, fontFileName)

			If File.Exists(fontPath) Then
				Return fontPath
			End If
		Next

		Log.Warn("Couldn't find any fallback font - even Arial is also unavailable!")
		Return ""
	End Function

	Private Delegate Function GetHandleDelegate(ByVal target As Control) As IntPtr
	''' <summary>
	''' Runs on the control's own thread through Invoke and returns IntPtr.Zero instead of throwing
	''' when the control is or becomes disposed; StartMPlayer treats zero as a closed window.
	''' </summary>
	Private Function GetWindowHandleAdapter(ByVal target As Control) As IntPtr
		If target.Disposing OrElse target.IsDisposed Then
			Return IntPtr.Zero
		End If

		Try
			Return target.Handle
		Catch ex As ObjectDisposedException
			Return IntPtr.Zero
		Catch ex As TargetInvocationException
			If TypeOf ex.InnerException Is ObjectDisposedException Then
				Return IntPtr.Zero
			End If
			Throw
		End Try
	End Function

	''' <summary>
	''' Walks a process snapshot to the entry whose id equals pid and opens its parent by id. It
	''' returns Nothing when pid is not in the snapshot; any failure, including GetProcessById
	''' throwing for a parent that has exited, is wrapped in ApplicationException.
	''' </summary>
	Private Shared Function GetParentProcess(ByVal pid As Integer) As Process
		' Parent of System Idle Process return itself, which will cause 
		' current process become a zombie.
		Dim parentProcess As Process = Nothing

		Try
			Dim entry As New Native.PROCESSENTRY32()
			entry.dwSize = CUInt(Marshal.SizeOf(GetType(Native.PROCESSENTRY32)))

			' With ownsHandle True, the snapshot handle is closed when the Using block ends, and a
			' failed snapshot shows up as IsInvalid.
			Using processWalkSnapshotHandle = New SafeFileHandle(Native.CreateToolhelp32Snapshot(CUInt(Native.SnapshotFlags.Process), 0), True)
				If processWalkSnapshotHandle.IsInvalid Then
					Throw New Win32Exception(Marshal.GetLastWin32Error(), "Unable to create process snapshot.")
				End If

				Dim result = Native.Process32First(processWalkSnapshotHandle.DangerousGetHandle(), entry)

				If result Then
					Do
						' Both sides are widened before comparing, so the unsigned id is compared
						' by value.
						If pid = CLng(entry.th32ProcessID) Then
							parentProcess = Process.GetProcessById(CInt(entry.th32ParentProcessID))
							Exit Do
						End If
						result = Native.Process32Next(processWalkSnapshotHandle.DangerousGetHandle(), entry)
					Loop While result
				Else
					' Process32First failing on a valid snapshot is reported with the last Win32
					' error code.
					Throw New ApplicationException(String.Format("Failed with win32 error code {0}", Marshal.GetLastWin32Error()))
				End If
			End Using
		Catch ex As Exception
			Throw New ApplicationException("Can't get the process.", ex)
		End Try

		Return parentProcess
	End Function

	''' <summary>
	''' Kills each running process with the player's name whose parent cannot be resolved or whose
	''' parent has this host's process name. Players started by other host programs are left
	''' running.
	''' </summary>
	Private Shared Sub KillAbandonedMplayerProcess()
		' The walk needs kernel32's Toolhelp; elsewhere it would kill every engine of that name.
		If Not Utils.IsRunningOnWindows Then Return
		Dim processes() As Process = Process.GetProcesses()
		Dim mplayerProcessNameWithOutExt = Path.GetFileNameWithoutExtension(MPLAYER_FILENAME)
		Dim currentProcessName As String
		' Only the name is kept; the Process object is disposed straight away.
		Using currentProcess As Process = Process.GetCurrentProcess()
			currentProcessName = currentProcess.ProcessName
		End Using

		Dim p As Process

		For Each p In processes
			Try
				' Reading the name of an exited or inaccessible process throws, and such entries
				' are skipped; the comparison is case-sensitive.
				If p.ProcessName.Equals(mplayerProcessNameWithOutExt) = False Then
					Continue For
				End If
			Catch ex As Exception
				Continue For
			End Try

			Dim parentProcess As Process = Nothing

			Try
				' Any lookup failure leaves the parent as Nothing, which leads to a kill below.
				parentProcess = GetParentProcess(p.Id)
			Catch ex As Exception
			End Try

			If parentProcess Is Nothing Then
				' In Windows XP, parent process of InvokePlayer.exe is not exist.
				Try
					p.Kill()
				Catch ex As Exception
				End Try
			Else
				Dim parentProcessName As String

				Try
					parentProcessName = parentProcess.ProcessName
				Catch ex As Exception
					' An unreadable parent name counts as a match, so the child is killed.
					parentProcessName = currentProcessName
				End Try

				If parentProcessName.Equals(currentProcessName) Then
					Try
						p.Kill()
					Catch ex As Exception
					End Try
				End If

				Try
					parentProcess.Close()
				Catch ex As Exception
				End Try
			End If

			' Releases the handle of every matching player, whether or not it was killed.
			p.Close()
		Next
	End Sub

	''' <summary>
	''' Failures, such as a process that has already exited, are logged and not rethrown.
	''' </summary>
	Private Sub KillMplayer()
		Try
			_mplayerProcess.Kill()
		Catch ex As Exception
			Log.Warn("Error occurred when killing Mplayer.", ex)
		End Try
	End Sub

	''' <summary>
	''' Splits on the first '=' only, so values that contain '=' stay whole, e.g. ANS_time_pos=12.5
	''' gives key time_pos and value 12.5.
	''' </summary>
	Private Function PreProcessANSMessage(ByVal data As String) As AnswerReceivedEventArgs
		' data = ANS_{name}=((value))

		Dim parts As String() = data.Substring(4).Split(New Char() {"="c}, 2)
		Log.DebugFormat("Received answer, key={0}, value={1}", parts(0), parts(1))

		' Only the awaited key is captured; answers for other keys still reach ANSReceived but do
		' not release QueryProperty.
		If _ansKeyWanted = parts(0) Then
			_ansValue = parts(1)
			_ansKeyWanted = ""
			_ansReceivedEvent.Set()
		End If

		Return New AnswerReceivedEventArgs(parts(0), parts(1))
	End Function

	Private Sub OnANSReceived(ByVal state As Object)
		RaiseEvent ANSReceived(Me, DirectCast(state, AnswerReceivedEventArgs))
	End Sub

	Private Sub OnIDReceived(ByVal state As Object)
		RaiseEvent IDReceived(Me, DirectCast(state, IdReceivedEventArgs))
	End Sub

	Private Sub OnStatusLineReceived(ByVal state As Object)
		RaiseEvent StatusLineReceived(Me, New StatusLineReceivedEventArgs(DirectCast(state, Match)))
	End Sub

	''' <summary>
	''' Formats with the current culture before delegating to the public overload.
	''' </summary>
	Private Sub SendCommand(ByVal commandFormat As String, ByVal arg As Object)
		Me.SendCommand(String.Format(commandFormat, arg))
	End Sub

	''' <summary>
	''' Returns 0 for a missing window or one without a created handle; otherwise Invoke runs the
	''' adapter on the control's thread and blocks until it returns.
	''' </summary>
	Private Function GetWindowHandle(ByVal window As Control) As Long
		If window Is Nothing Then
			Return 0
		End If

		If window.IsHandleCreated = False Then
			Return 0
		End If

		Dim windowHandle As IntPtr = window.Invoke(
			New GetHandleDelegate(AddressOf Me.GetWindowHandleAdapter),
			New Object() {window})

		' Widened to Int64 and written into -wid as a decimal number.
		Return windowHandle.ToInt64()
	End Function

	''' <summary>
	''' Builds the command line in a fixed order (optional filters, common switches, start position,
	''' subtitle switches, rotation, extra arguments, quoted URL), then launches the player with
	''' redirected streams and sets up the writer and reader.
	''' </summary>
	Private Sub StartMPlayer(ByVal ownerWindow As Control, ByVal url As String, ByVal startPosition As Double, ByVal additionalArguments As String)
		Dim playerProcess As New Process()
		Dim config As MPlayerConfiguration = ConfigurationManager.GetConfiguration(Of MPlayerConfiguration)()
		Dim arguments As New StringBuilder()

		Dim subtitles As SubtitleSettings = config.SubtitleSettings

		Dim windowHandle As Long = Me.GetWindowHandle(ownerWindow)

		' Returns without starting, so Process stays Nothing and commands throw.
		If windowHandle = 0 Then
			Log.Warn("ownerWindow is closed during initialization.")
			Return
		End If

		' postprocessing init
		If config.EnablePostProcessing Then
			arguments.AppendFormat("-vf-add pp=de -autoq 100 ")
		End If

		' bluring or sharpening init
		If config.BlurOrSharpeningStrength <> 0.0 Then
			' Invariant culture keeps '.' as the decimal point, e.g. strength 0.5 gives
			' smartblur=2.5:0.5:0.
			arguments.AppendFormat(Globalization.CultureInfo.InvariantCulture, "-vf-add smartblur=2.5:{0}:0 ", config.BlurOrSharpeningStrength)
		End If

		' common init
		arguments.AppendFormat(
			"-slave -msglevel all={10}:identify=9 -noconsolecontrols -osdlevel 0 -framedrop -nokeepaspect -subfont-autoscale 2 -cache {0} -cache-min 1 -vo {2} -wid {4} -lavdopts threads={5} -autosync 60 -mc 4 -colorkey 0x{6:x6} -vf-add screenshot -vf-add expand=::::1:1:4 -ao {9}",
			config.CacheSize,
			config.CacheMinPercentage,
			config.VideoOutputDevice,
			subtitles.Font,
			windowHandle,
			Environment.ProcessorCount,
			ColorTranslator.ToWin32(ownerWindow.BackColor),
			Screen.PrimaryScreen.Bounds.Width,
			Screen.PrimaryScreen.Bounds.Height,
			config.AudioOutputDevice,
			config.MessageLevel
		)

		' start position init
		If startPosition <> 0.0 Then
			' E.g. 90.25 gives -ss 90.25; a start of exactly 0 adds no switch.
			arguments.AppendFormat(Globalization.CultureInfo.InvariantCulture, " -ss {0}", startPosition)
		End If

		' subtitle init
		arguments.AppendFormat(
			" -subfont ""{0}"" -fontconfig -threaded-fontconfig-update ",
			Me.GetFallbackFontPath()
		)

		' The D format writes the alignment value as a plain integer.
		arguments.AppendFormat(
			" -subpos {0} -subalign {1:D}",
			subtitles.Position,
			subtitles.GetAlignmentValue()
		)

		' Without libass, size, outline and blur go out as the player's own subtitle-font
		' switches.
		If subtitles.EnableLibass = False Then
			' libass is disabled
			arguments.AppendFormat(
				Globalization.CultureInfo.InvariantCulture,
				" -noass -subfont-text-scale {0} -subfont-outline {1} -subfont-blur {2}",
				subtitles.Size,
				subtitles.BorderThickness,
				subtitles.OutlineBlur
			)
		Else
			' libass is enabled
			Dim assStyles As String = PlayerCoreUtils.MakeAssForceStyles(subtitles)
			' The font scale is the configured size divided by
			' PlayerCoreUtils.ASS_FONT_SCALE_COEFFICIENT and is formatted with invariant culture.
			arguments.AppendFormat(
				Globalization.CultureInfo.InvariantCulture,
				" -ass -ass-force-style ""{0}"" -ass-font-scale {1}",
				assStyles,
				subtitles.Size / PlayerCoreUtils.ASS_FONT_SCALE_COEFFICIENT,
				subtitles.Color.R,
				subtitles.Color.G,
				subtitles.Color.B,
				subtitles.BorderColor.R,
				subtitles.BorderColor.G,
				subtitles.BorderColor.B
			)
		End If

		' video filter init
		arguments.Append(" -vf-add eq2")

		' Normal adds no filter.
		Select Case config.RotateFlipMode
			Case RotateFlipMode.Normal
			Case RotateFlipMode.RotateCounterClockwise90Flip, _
				RotateFlipMode.RotateClockwise90, _
				RotateFlipMode.RotateCounterClockwise90, _
				RotateFlipMode.RotateClockwise90Flip
				' Passes the enum value minus one, e.g. RotateClockwise90 (2) gives rotate=1.
				arguments.AppendFormat(" -vf-add rotate={0}", config.RotateFlipMode - 1)
			' A 180 degree turn is built from a vertical flip plus a horizontal mirror.
			Case RotateFlipMode.Rotate180
				arguments.Append(" -vf-add flip -vf-add mirror")
			Case RotateFlipMode.FlipHorizontally
				arguments.Append(" -vf-add mirror")
			Case RotateFlipMode.FlipVertically
				arguments.Append(" -vf-add flip")
		End Select

		' user arguments
		arguments.Append(" ")
		' Appended as given, with no quoting or escaping.
		arguments.Append(additionalArguments)

		' url
		arguments.AppendFormat(" ""{0}""", url.Replace("""", "%22"))

		Dim assemblyPath As String = System.Reflection.Assembly.GetExecutingAssembly().Location

		With playerProcess.StartInfo
			.Arguments = arguments.ToString()
			' The player executable must sit in the same directory as this assembly.
			.FileName = Path.Combine(Path.GetDirectoryName(assemblyPath), MPLAYER_FILENAME)
			' Environment variables are set on the StartInfo before Start, which requires
			' UseShellExecute to be False, as set below.
			PlayerCoreUtils.SetMplayerEnvironmentVariables(playerProcess)
			.CreateNoWindow = True
			.RedirectStandardInput = True
			.RedirectStandardOutput = True
			.RedirectStandardError = True
			' Redirecting the streams also requires UseShellExecute False.
			.UseShellExecute = False
			.WindowStyle = ProcessWindowStyle.Hidden
			Log.DebugFormat("MPlayer location: {0}", .FileName)
			Log.DebugFormat("Using arguments: {0}", .Arguments)
		End With

		' The handler is attached and events are enabled before Start, so even an immediate crash
		' raises ExceptionallyExited.
		AddHandler playerProcess.Exited, AddressOf OnMPlayerExceptionallyExited
		playerProcess.EnableRaisingEvents = True

		Try
			playerProcess.Start()
		Catch ex As Exception
			Log.Error("Unable to start MPlayer", ex)
			' Rethrown with the process and writer fields still unset, so the instance stays
			' unstarted.
			Throw
		End Try

		_mplayerProcess = playerProcess

		' UTF8Encoding(False) writes no byte-order mark, so the first command reaches the player
		' without prefix bytes.
		_standardInput = New StreamWriter(playerProcess.StandardInput.BaseStream, New System.Text.UTF8Encoding(False))
		_standardInput.AutoFlush = True
		' Every command ends with a bare LF rather than CR LF.
		_standardInput.NewLine = CStr(Convert.ToChar(10)) 'Newline is Unix LF

		' Starting the reader begins the output events handled by OnStdOutDataReceived and
		' OnStdErrDataReceived.
		_standardStreamReader = New StandardStreamAsyncReader(playerProcess)
		_standardStreamReader.Start()

		' Priorities for both this host process and the player come from configuration strings.
		Utils.TrySetProcessPriorityByString(Process.GetCurrentProcess(), config.ProcessPriority)
		Utils.TrySetProcessPriorityByString(playerProcess, config.MPlayerPriority)

		Log.Info("MPlayer started")
	End Sub

	Private Sub StopMPlayer(ByVal force As Boolean)
		If _mplayerProcess IsNot Nothing Then
			' Events are disabled and the handler removed first, so the exit this method causes
			' does not raise ExceptionallyExited.
			_mplayerProcess.EnableRaisingEvents = False

			RemoveHandler _mplayerProcess.Exited, AddressOf OnMPlayerExceptionallyExited

			If _mplayerProcess.HasExited = False Then
				Try
					' The mute command doubles as a probe: an IOException on the pipe switches to
					' a forced kill.
					Me.SendCommand("mute 1")
				Catch ex As IOException
					force = True
				End Try

				If force Then
					Log.Debug("Killing MPlayer...")
					KillMplayer()
				Else
					Log.Debug("Instructing MPlayer to quit...")
					' Graceful path: quit, then up to 5 seconds for the exit before killing.
					Me.SendCommand("quit")
					_standardInput.Flush()

					If _mplayerProcess.WaitForExit(5000) = False Then
						Log.Warn("Mplayer don't exit - killing it.")
						KillMplayer()
					End If
				End If
			End If

			' Close errors are ignored and the field is cleared, so CheckMPlayerProcess rejects
			' later commands.
			If _standardInput IsNot Nothing Then
				Try
					_standardInput.Close()
				Catch ex As Exception
				End Try
				_standardInput = Nothing
			End If

			' Disposes the Process object and the stream reader and clears both fields.
			DisposeMPlayerProcess()

		End If
	End Sub

	''' <summary>
	''' Runs once, before the first instance is created or any shared member is used, so leftover
	''' players are killed before a new one starts.
	''' </summary>
	Shared Sub New()
		KillAbandonedMplayerProcess()
	End Sub
End Class
