' Stand-in for i264core.exe, the product's own mplayer build, which can't be had. The player core
' (TalvoMex.I264Player.PlayerCore/MplayerProcess.vb) starts it beside its assembly with mplayer's
' options and talks to it in mplayer's slave mode. It runs Debian's mplayer with the same options
' and hands commands and output through, translating only what Debian's build lacks, each answer
' taken from mplayer's own output:
' - the options -threaded-fontconfig-update (dropped) and -cache 0 (-nocache), and the Windows
'   video outputs the settings offer (-vo directx, directx:noaccel, direct3d) as X11's;
' - set_property pause (Debian answers NOT_IMPLEMENTED): mplayer is asked for its pause state and
'   the pause command toggles it where it differs from the last state asked for;
' - set_property pause_before_seek: the next seek goes with the pausing prefix;
' - ID_DEMUXER_SEEK_COMPLETED, printed once mplayer answers a query sent behind a seek. While
'   Debian's mplayer waits for the stream in a seek it reads and drops the commands it gets, so
'   the query is repeated until answered and the core's commands wait for the seek to end;
' - get_property cache_fill: the cache fill of mplayer's latest status line, or 100 once the
'   cache holds the rest of the stream (stream_pos and stream_length). A paused mplayer prints a
'   status line only when it steps a frame, so the first of these queries steps one;
' - set_property ass_force_styles: Debian's libass takes styles only at start
'   (-ass-force-style, which the core passes), so a change waits for the next start;
' - screenshot2 0 "file": screenshot 0 of the picture as shown, subtitles in it: the screenshot
'   filter the core puts first in the chain goes last, behind expand's OSD and (with -ass)
'   libass's filter, which mplayer would otherwise add at the end. The picture mplayer writes
'   into its working directory is moved to the file, its folder made if need be, once mplayer
'   has moved on.
' mplayer runs in a process group of its own under a shell that setpriv --pdeathsig TERM ends with
' this process, even when the core kills it: the shell then kills the group, mplayer and the cache
' process it forks. The exit code is mplayer's.
Module Program
    Private ReadOnly PausingPrefix As New Regex("^(pausing_keep_force|pausing_keep|pausing_toggle|pausing)\s+")
    Private ReadOnly StatusLine As New Regex("^\s*(A:|V:).*\s(?<fill>\d+)%[^%]*$")
    Private ReadOnly ScreenshotWritten As New Regex("^\*\*\* screenshot '(?<name>.+)' \*\*\*$")
    Private ReadOnly Screenshot2 As New Regex("^screenshot2\s+(?<mode>\d+)\s+""(?<file>.*)""\s*$")
    Private ReadOnly X11VideoOutputs As New Dictionary(Of String, String) From {{"directx", "xv,x11"}, {"direct3d", "xv,x11"}, {"directx:noaccel", "x11"}}

    Private ReadOnly _lock As New Object
    Private _input As StreamWriter
    Private _output As StreamWriter
    ''' <summary>
    ''' mplayer answers each property's queries in order: per name, Nothing for a query handed
    ''' through, or what to do with the answer to one of ours.
    ''' </summary>
    Private ReadOnly _pendingAnswers As New Dictionary(Of String, Queue(Of Action(Of String)))
    Private ReadOnly _screenshotFiles As New Queue(Of String)
    Private _cacheSizeKB As Integer
    Private _lastCacheFill As Integer
    Private _pauseBeforeSeek As Boolean
    Private _wantPaused As Boolean
    Private _pauseQueries As Integer
    Private _seeking As Boolean
    Private ReadOnly _held As New Queue(Of String)

    Function Main(argv As String()) As Integer
        Dim args As New List(Of String)
        For i = 0 To argv.Length - 1
            If argv(i) = "-threaded-fontconfig-update" Then Continue For
            If argv(i) = "-cache" AndAlso i + 1 < argv.Length AndAlso Integer.TryParse(argv(i + 1), _cacheSizeKB) AndAlso _cacheSizeKB = 0 Then
                args.Add("-nocache")
                i += 1
                Continue For
            End If
            If argv(i) = "-vf-add" AndAlso i + 1 < argv.Length AndAlso argv(i + 1) = "screenshot" Then
                i += 1
                Continue For
            End If
            If i > 0 AndAlso argv(i - 1) = "-vo" Then
                args.Add(String.Join(",", argv(i).Split(","c).Select(Function(vo) If(X11VideoOutputs.ContainsKey(vo), X11VideoOutputs(vo), vo))))
                Continue For
            End If
            args.Add(argv(i))
        Next
        args.AddRange({"-vf-add", If(args.Contains("-ass"), "ass,screenshot", "screenshot")})

        Dim latin1 = Encoding.GetEncoding(28591)
        Dim mplayer As New Process()
        With mplayer.StartInfo
            .FileName = "setpriv"
            .Arguments = "--pdeathsig TERM -- sh -c 'exec 3<&0; setsid mplayer ""$@"" <&3 3<&- & trap ""kill -9 -$!"" TERM; wait $!' i264core " &
                         String.Join(" ", args.Select(Function(a) """" & a.Replace("\", "\\").Replace("""", "\""") & """"))
            .UseShellExecute = False
            .RedirectStandardInput = True
            .RedirectStandardOutput = True
            .StandardOutputEncoding = latin1
        End With
        mplayer.Start()
        _input = New StreamWriter(mplayer.StandardInput.BaseStream, New UTF8Encoding(False)) With {.AutoFlush = True, .NewLine = vbLf}
        _output = New StreamWriter(Console.OpenStandardOutput(), latin1) With {.AutoFlush = True, .NewLine = vbLf}

        ' This process ends with mplayer, when its output ends.
        Dim reader As New Thread(Sub()
                                     ReadOutput(mplayer.StandardOutput)
                                     mplayer.WaitForExit()
                                     Environment.Exit(mplayer.ExitCode)
                                 End Sub)
        reader.Start()

        ' Commands until the core closes the pipe; then mplayer is told to quit. This thread
        ' started mplayer and stays until the end, as setpriv's death signal follows it.
        Dim commands As New StreamReader(Console.OpenStandardInput(), New UTF8Encoding(False))
        Do
            Dim line = commands.ReadLine()
            If line Is Nothing Then Exit Do
            Translate(line)
        Loop
        Try
            Send("quit")
        Catch ex As IOException
        End Try
        reader.Join()
        Return mplayer.ExitCode
    End Function

    Private Sub Send(command As String)
        SyncLock _lock
            _input.WriteLine(command)
        End SyncLock
    End Sub

    Private Sub Emit(line As String)
        SyncLock _output
            _output.WriteLine(line)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sends get_property; the answer goes to onAnswer, or to the core when that is Nothing.
    ''' </summary>
    Private Sub Query(prefix As String, name As String, onAnswer As Action(Of String))
        SyncLock _lock
            If Not _pendingAnswers.ContainsKey(name) Then _pendingAnswers(name) = New Queue(Of Action(Of String))
            _pendingAnswers(name).Enqueue(onAnswer)
            _input.WriteLine((prefix & " get_property " & name).Trim())
        End SyncLock
    End Sub

    Private Sub Translate(line As String)
        SyncLock _lock
            If _seeking OrElse _held.Count > 0 Then
                _held.Enqueue(line)
            Else
                Hand(line)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs under _lock, so commands go to mplayer in the order the core sent them.
    ''' </summary>
    Private Sub Hand(line As String)
        Dim prefixMatch = PausingPrefix.Match(line)
        Dim prefix = If(prefixMatch.Success, prefixMatch.Groups(1).Value, "")
        Dim command = line.Substring(prefixMatch.Length).Trim()
        Dim words = command.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If words.Length = 0 Then
            Send(line)
            Return
        End If
        Dim value = If(words.Length > 2, words(2), "")

        If words(0) = "set_property" AndAlso words.Length > 1 Then
            Select Case words(1)
                Case "pause_before_seek"
                    _pauseBeforeSeek = (value = "yes" OrElse value = "1")
                    Return
                Case "pause"
                    _wantPaused = (value = "yes" OrElse value = "1")
                    _pauseQueries += 1
                    Query(prefix, "pause", AddressOf OnPauseAnswer)
                    Return
                Case "ass_force_styles"
                    Return
            End Select
        ElseIf words(0) = "seek" Then
            Send((If(_pauseBeforeSeek, "pausing", prefix) & " " & command).Trim())
            _seeking = True
            ThreadPool.QueueUserWorkItem(Sub()
                                             Do While _seeking
                                                 Query("pausing_keep_force", "time_pos", AddressOf OnSeekCompleted)
                                                 Thread.Sleep(250)
                                             Loop
                                         End Sub)
            Return
        ElseIf words(0) = "get_property" AndAlso words.Length > 1 Then
            If words(1) = "cache_fill" Then
                If _cacheSizeKB <= 0 Then
                    Emit("ANS_ERROR=PROPERTY_UNAVAILABLE")
                Else
                    Query(If(prefix = "pausing_keep_force", "pausing_keep", prefix), "stream_pos",
                          Sub(position) Query("pausing_keep_force", "stream_length",
                                              Sub(length) Emit("ANS_cache_fill=" & CacheFill(Long.Parse(position), Long.Parse(length)))))
                End If
            Else
                Query(prefix, words(1), Nothing)
            End If
            Return
        ElseIf words(0) = "screenshot2" Then
            Dim m = Screenshot2.Match(command)
            If m.Success Then
                SyncLock _screenshotFiles
                    _screenshotFiles.Enqueue(m.Groups("file").Value.Replace("\""", """").Replace("\\", "\"))
                End SyncLock
                Send((prefix & " screenshot " & m.Groups("mode").Value).Trim())
                Return
            End If
        End If
        Send(line)
    End Sub

    ''' <summary>
    ''' The first answer behind a seek ends it; the other queries sent behind it were dropped or
    ''' are answered to the core. Then the commands held meanwhile go on, up to the next seek.
    ''' </summary>
    Private Sub OnSeekCompleted(answer As String)
        SyncLock _lock
            If Not _seeking Then Return
            _seeking = False
            _pendingAnswers("time_pos").Clear()
            Emit("ID_DEMUXER_SEEK_COMPLETED")
            Do While _held.Count > 0 AndAlso Not _seeking
                Hand(_held.Dequeue())
            Loop
        End SyncLock
    End Sub

    ''' <summary>
    ''' Only the answer to the latest set_property pause decides, against the state last asked for.
    ''' </summary>
    Private Sub OnPauseAnswer(answer As String)
        SyncLock _lock
            _pauseQueries -= 1
            If _pauseQueries = 0 AndAlso (answer = "yes") <> _wantPaused Then Send("pause")
        End SyncLock
    End Sub

    ''' <summary>
    ''' The status line's percentage is the share of the cache filled ahead of the demuxer; once
    ''' that reaches the stream's end (within one percent) nothing more can come, which is full.
    ''' </summary>
    Private Function CacheFill(position As Long, length As Long) As Integer
        Dim cacheBytes = CLng(_cacheSizeKB) * 1024
        If position + (_lastCacheFill + 1) * cacheBytes \ 100 >= length Then Return 100
        Return _lastCacheFill
    End Function

    ''' <summary>
    ''' Splits mplayer's output at CR (status lines) and LF, and hands each line on with LF.
    ''' </summary>
    Private Sub ReadOutput(reader As StreamReader)
        Dim line As New StringBuilder
        Dim buffer(4095) As Char
        Do
            Dim count = reader.Read(buffer, 0, buffer.Length)
            If count <= 0 Then Exit Do
            For i = 0 To count - 1
                If buffer(i) = vbCr OrElse buffer(i) = vbLf Then
                    If line.Length > 0 Then OnOutputLine(line.ToString())
                    line.Clear()
                Else
                    line.Append(buffer(i))
                End If
            Next
        Loop
        If line.Length > 0 Then OnOutputLine(line.ToString())
    End Sub

    Private Sub OnOutputLine(line As String)
        Dim status = StatusLine.Match(line)
        If status.Success Then _lastCacheFill = Integer.Parse(status.Groups("fill").Value)

        If line.StartsWith("ANS_") AndAlso line.IndexOf("="c) > 4 Then
            Dim name = line.Substring(4, line.IndexOf("="c) - 4)
            Dim onAnswer As Action(Of String) = Nothing
            SyncLock _lock
                If _pendingAnswers.ContainsKey(name) AndAlso _pendingAnswers(name).Count > 0 Then onAnswer = _pendingAnswers(name).Dequeue()
            End SyncLock
            If onAnswer IsNot Nothing Then
                onAnswer(line.Substring(line.IndexOf("="c) + 1))
                Return
            End If
        End If

        Dim shot = ScreenshotWritten.Match(line)
        If shot.Success Then
            Dim target As String = Nothing
            SyncLock _screenshotFiles
                If _screenshotFiles.Count > 0 Then target = _screenshotFiles.Dequeue()
            End SyncLock
            ' The picture is complete once mplayer answers a later query.
            If target IsNot Nothing Then Query("pausing_keep_force", "time_pos", Sub(answer) MoveScreenshot(shot.Groups("name").Value, target))
        End If
        Emit(line)
    End Sub

    Private Sub MoveScreenshot(name As String, target As String)
        Try
            If File.Exists(target) Then File.Delete(target)
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(target)))
            File.Move(name, target)
        Catch ex As Exception
            Console.Error.WriteLine("i264core: unable to move screenshot {0} to {1}: {2}", name, target, ex.Message)
        End Try
    End Sub
End Module
