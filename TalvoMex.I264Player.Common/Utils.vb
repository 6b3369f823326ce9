' Shared helpers covering one-shot thread-pool timers, Windows and Mono detection, launching
' helper executables and URLs, and naming objects per assembly, user and session. SetTimeout and
' SetTimeoutCallback share a SetTimeoutState and its lock. FillManagedProcessStartInfo sets the
' file to run, and CreateManagedProcess then quotes it and appends arguments. GetInstanceID
' combines the assembly's GUID and version with GetSessionId, and the naming methods prefix that
' ID.
Imports System
Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.VisualBasic
Imports TalvoMex.I264Player.Common.Diagnostics

Public NotInheritable Class Utils
	''' <summary>
	''' Passes callback and state to the pool thread, together with the handle the callback must
	''' unregister; each instance is also the lock its two users share.
	''' </summary>
	Private Class SetTimeoutState
		Public Callback As WaitCallback
		Public State As Object
		Public Handle As RegisteredWaitHandle
	End Class
	Public Shared Function SetTimeout(callback As WaitCallback, state As Object, timeout As TimeSpan) As RegisteredWaitHandle
		' CInt rounds fractional milliseconds and throws OverflowException past Integer.MaxValue.
		Return SetTimeout(callback, state, CInt(timeout.TotalMilliseconds))
	End Function

    ''' <summary>
    ''' Fires callback once on a pool thread after the timeout by waiting on an event that is never
    ''' set; unregistering the returned handle before then cancels it, and -1 waits forever.
    ''' </summary>
    Public Shared Function SetTimeout(callback As WaitCallback, state As Object, millisecondsTimeout As Integer) As RegisteredWaitHandle
        Dim timeoutState As SetTimeoutState = New SetTimeoutState
		timeoutState.Callback = callback
		timeoutState.State = state
		' If the timer fires at once, SetTimeoutCallback blocks on this lock until Handle is
		' assigned, instead of finding it Nothing.
		SyncLock timeoutState
			timeoutState.Handle = ThreadPool.RegisterWaitForSingleObject(_neverSignalEvent, AddressOf SetTimeoutCallback, timeoutState, millisecondsTimeout, True)
		End SyncLock
		Return timeoutState.Handle
    End Function

	Private Shared Sub SetTimeoutCallback(state As Object, isTimeout As Boolean)
		'isTimeout should be true since _neverSignalEvent should not be set
		If Not BugCheck.AssertNonFatal(isTimeout, "Utils._neverSignalEvent is signaled") Then
			_neverSignalEvent.Reset()
		End If
		Dim timeoutState As SetTimeoutState = TryCast(state, SetTimeoutState)
		SyncLock timeoutState
			timeoutState.Handle.Unregister(Nothing)
		End SyncLock
		timeoutState.Callback.Invoke(timeoutState.State)
    End Sub

    Private Sub New()
    End Sub


    <DllImport("kernel32.dll")> _
    Private Shared Function ProcessIdToSessionId(dwProcessId As UInteger, ByRef pSessionId As UInteger) As Boolean
    End Function

    Public Shared ReadOnly Property IsRunningOnMono() As Boolean
        Get
            Return _isRunningOnMono
        End Get
    End Property

    Public Shared ReadOnly Property IsRunningOnWindows() As Boolean
        Get
            ' Static local, so the platform test runs once; any platform other than Unix, MacOSX
            ' or the extra numeric value counts as Windows.
            Static isWindows As Boolean = (System.Environment.OSVersion.Platform <> PlatformID.Unix AndAlso System.Environment.OSVersion.Platform <> PlatformID.MacOSX AndAlso CInt(System.Environment.OSVersion.Platform) <> 128)
            Return isWindows
        End Get
    End Property

    Public Shared Sub TrySetProcessPriorityByString(process As  Process, priorityString As String)
        If process Is Nothing Then
            Throw New ArgumentNullException("process", "process is null.")
        End If
        If String.IsNullOrEmpty(priorityString) Then
            Throw New ArgumentException("priorityString is null or empty.", "priorityString")
        End If

        ' Enum.IsDefined matches names exactly, so "High" applies while "high" or an unknown name
        ' is silently ignored.
        If [Enum].IsDefined(GetType(ProcessPriorityClass), priorityString) Then
            Dim priority As ProcessPriorityClass = CType([Enum].Parse(GetType(ProcessPriorityClass), priorityString), ProcessPriorityClass)
            process.PriorityClass = priority
        End If
    End Sub

    Public Shared Sub FillManagedProcessStartInfo(fileName As String, processStartInfo As ProcessStartInfo)
        If String.IsNullOrEmpty(fileName) Then
            Throw New ArgumentException("fileName is nothing or empty.", "fileName")
        End If
        If processStartInfo Is Nothing Then
            Throw New ArgumentNullException("processStartInfo", "processStartInfo is nothing.")
        End If

        If IsRunningOnMono Then
            Dim currentExePath As String = Process.GetCurrentProcess().MainModule.FileName
            ' With USING_BOOTSTRAPPER non-empty, looks for the bare file name under
            ' etc\bootstrapper beside the running executable, then beside it directly, and throws
            ' FileNotFoundException if neither exists.
            If (Not String.IsNullOrEmpty(System.Environment.GetEnvironmentVariable("USING_BOOTSTRAPPER"))) Then
                processStartInfo.FileName = Path.Combine(Path.GetDirectoryName(currentExePath), Path.Combine("etc\bootstrapper\", Path.GetFileName(fileName)))
                If Not File.Exists(processStartInfo.FileName) Then
                    Log.InfoFormat("{0} doesn't exist.", processStartInfo.FileName)
                    processStartInfo.FileName = Path.Combine(Path.GetDirectoryName(currentExePath), Path.GetFileName(fileName))
                    If (Not File.Exists(processStartInfo.FileName)) Then
                        Log.InfoFormat("{0} doesn't exist.", processStartInfo.FileName)
                        Throw New FileNotFoundException("Can't find bootstrapper for " & fileName)
                    End If
                End If
            Else
                ' Otherwise the current main module is re-run with the quoted target as its
                ' argument, which CreateManagedProcess appends to.
                processStartInfo.FileName = currentExePath
                processStartInfo.Arguments = String.Format("""{0}""", fileName)
                processStartInfo.CreateNoWindow = True
            End If
        Else
            processStartInfo.FileName = fileName
        End If
    End Sub

    ''' <summary>
    ''' Returns an unstarted Process. Example: on .NET under Windows, Tool.exe with -v gives
    ''' FileName Tool.exe in double quotes and Arguments " -v"; under Mono without the bootstrapper,
    ''' Arguments holds the quoted Tool.exe followed by -v.
    ''' </summary>
    Public Shared Function CreateManagedProcess(fileName As String, arguments As String) As Process
        If String.IsNullOrEmpty(fileName) Then
            Throw New ArgumentException("fileName is nothing or empty.", "fileName")
        End If

        Dim result As Process = New Process()
        Dim sb As StringBuilder = New StringBuilder()

        Dim startInfo As ProcessStartInfo = result.StartInfo
        Utils.FillManagedProcessStartInfo(fileName, startInfo)

        ' Quoted so paths with spaces survive, since the file is started directly rather than
        ' through the shell. Mono on other systems takes the name as the path itself.
        If IsRunningOnWindows Then
            startInfo.FileName = String.Format("""{0}""", startInfo.FileName)
        End If
        startInfo.UseShellExecute = False

        If Not String.IsNullOrEmpty(arguments) Then
            sb.AppendFormat(" {0}", arguments)
        End If

        ' Using += keeps any arguments FillManagedProcessStartInfo set, and the leading space
        ' separates them.
        startInfo.Arguments += sb.ToString()

        Return result
    End Function

    Public Shared Function CreateManagedProcess(fileName As String) As Process
        Return CreateManagedProcess(fileName, String.Empty)
    End Function

	''' <summary>
	''' The prefix makes one name differ across assembly GUIDs, major or minor versions, users and
	''' Windows sessions.
	''' </summary>
	Public Shared Function GenerateObjectName(keyAssembly As [Assembly], objectName As String) As String
        Return GetInstanceID(keyAssembly) & objectName
	End Function

	Public Shared Function GenerateObjectName(objectName As String) As String
		Return GetApplicationInstanceID() + objectName
	End Function

    Public Shared Function GetApplicationInstanceID() As String
        Return GetInstanceID([Assembly].GetEntryAssembly())
    End Function

	''' <summary>
	''' A missing path gives 0, and an entry that throws while being read adds nothing instead of
	''' failing the total.
	''' </summary>
	Public Shared Function GetDirectorySize(path As String) As Long
		If Not Directory.Exists(path) Then
			Return 0L
		End If
        Dim size As Long = 0
		For Each info As FileSystemInfo In New DirectoryInfo(path).GetFileSystemInfos()
			Try
				If TypeOf info Is DirectoryInfo Then
					size += GetDirectorySize(info.FullName)
				Else
					size += (DirectCast(info, FileInfo)).Length
				End If
			Catch ex As Exception
			End Try
		Next
        Return size
	End Function

    ''' <summary>
    ''' Creates the directory if needed, then writes and deletes a one-character file with a random
    ''' name. Only access, security and path-length errors give False; others, such as IOException,
    ''' reach the caller.
    ''' </summary>
    Public Shared Function IsDirectoryWritable(dir As String) As Boolean
        Dim result As Boolean
        Try
            If Not Directory.Exists(dir) Then
                Directory.CreateDirectory(dir)
            End If

            Dim tmp As String = Path.Combine(dir, Path.GetRandomFileName())
            File.WriteAllText(tmp, " ")
            File.Delete(tmp)
            result = True
        Catch ex As UnauthorizedAccessException
            result =  False
        Catch ex As SecurityException
            result =  False
        Catch ex As PathTooLongException
            result =  False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' UInteger.MaxValue marks the session ID as not yet fetched.
    ''' </summary>
    Private Shared _sessionId As UInteger = UInteger.MaxValue
    Private Shared Function GetSessionId() As UInteger
        If Not IsRunningOnWindows Then Return 0
        If _sessionId = UInteger.MaxValue Then
            ' Leaves the sentinel before the call, so the native lookup runs only once whether or
            ' not it succeeds.
            _sessionId = 0
            ProcessIdToSessionId(CUInt(Process.GetCurrentProcess().Id), _sessionId)
        End If
        Return _sessionId
    End Function

    Private Shared Function GetInstanceID(asm As Assembly) As String
        Dim instanceGuid As Guid
        Dim attributes As Object() = asm.GetCustomAttributes(GetType(GuidAttribute), True)
        If attributes Is Nothing OrElse attributes.Length = 0 Then
            instanceGuid = New Guid(MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(asm.FullName)))
        Else
            instanceGuid = New Guid(CType(attributes(0), GuidAttribute).Value)
        End If
        Dim currentVersion As String = asm.GetName().Version.ToString()

        ' Only major and minor are used, so builds that differ only in build or revision number
        ' share an ID.
        Dim versionParts As String() = currentVersion.Split(New [Char]() {"."c})
        Dim result As String = String.Format("{0:N}{1}.{2}.{3}.{4}.{5}", instanceGuid, versionParts(0), versionParts(1), Environment.UserDomainName, _
            Environment.UserName, GetSessionId()).Replace("\"c, "_"c)
        Return result.ToUpperInvariant()
    End Function

    Public Shared Function GetMainWindow() As IWin32Window
        ' The window walk is user32's: elsewhere no main window is found, and dialogs have no owner.
        If Not IsRunningOnWindows Then Return Nothing
		Return MainWindowFinder.GetMainWindow()
    End Function

    Public Shared Sub LaunchUrl(url As String)
        If IsRunningOnWindows Then
			'shim to call into url.dll since process.start doesn't work on recent windows platforms.
			Dim safeUrl As String = url
			' Quotes become %22 so the URL can't close the quoted argument early; for example, a"b
			' is passed as a%22b.
			If safeUrl IsNot Nothing Then safeUrl = safeUrl.Replace("""", "%22")
			Process.Start("rundll32.exe", String.Format("url.dll,FileProtocolHandler ""{0}""", safeUrl))
        Else
            Process.Start(url)
        End If
	End Sub

    ''' <summary>
    ''' ClearPosixLocaleEnvironmentVariables
    ''' </summary>
    ''' <remarks>
    ''' This method is for workaround Mono issue: https://github.com/mono/mono/issues/319 .
    ''' </remarks>
    Public Shared Sub ClearPosixLocaleEnvironmentVariables()
        ' Setting Nothing deletes each variable for this process and for child processes started
        ' later.
        System.Environment.SetEnvironmentVariable("LC_ALL", Nothing)
        System.Environment.SetEnvironmentVariable("LC_MESSAGES", Nothing)
        System.Environment.SetEnvironmentVariable("LANG", Nothing)
    End Sub

	Public Shared ReadOnly Property IsDesignMode() As Boolean
        Get
			Return False
        End Get
    End Property

	'Provide a way to never signal event
	Private Shared _neverSignalEvent As ManualResetEvent = New ManualResetEvent(false)
    ''' <summary>
    ''' The Mono.Runtime type exists only on Mono.
    ''' </summary>
    Private Shared ReadOnly _isRunningOnMono As [Boolean] = (Type.GetType("Mono.Runtime") IsNot Nothing)

	Private Shared ReadOnly Property Log() As log4net.ILog
    Get
			If _log Is Nothing Then
				_log = LoggingUtils.GetStaticLog(GetType(Utils))
			End If
			Return _log
		End Get
    End Property
	Private Shared _log As log4net.ILog
End Class
