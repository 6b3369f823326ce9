' Stand-in for MonoTorrent (old 0.x API): the piece writers, the IO unit they pass along and the
' IO loop, with the members the project's disk writers (010) call.
Imports System.Threading
Imports MonoTorrent.Common

Namespace Client

    ''' <summary>
    ''' One read or write of Count bytes at Offset, a byte position across all the torrent's files
    ''' taken end to end. Buffer holds the bytes; ActualCount gathers what a read delivered.
    ''' </summary>
    Public Class BufferedIO

        Friend Const BlockSize As Integer = 16384

        Public ReadOnly Property Buffer As ArraySegment(Of Byte)
        Public ReadOnly Property Offset As Long
        Public ReadOnly Property Count As Integer
        Public ReadOnly Property PieceLength As Integer
        Public ReadOnly Property Files As TorrentFile()
        Public ReadOnly Property Path As String
        Public Property ActualCount As Integer

        Public Sub New(buffer As ArraySegment(Of Byte), offset As Long, count As Integer, pieceLength As Integer, files As TorrentFile(), path As String)
            Me.Buffer = buffer
            Me.Offset = offset
            Me.Count = count
            Me.PieceLength = pieceLength
            Me.Files = files
            Me.Path = path
        End Sub

        ''' <summary>
        ''' The IO of count bytes from the start of a 16384-byte block of a piece. The last
        ''' argument is taken for the callers' form; this stand-in keeps nothing of it.
        ''' </summary>
        Public Sub New(buffer As ArraySegment(Of Byte), pieceIndex As Integer, blockIndex As Integer, count As Integer, pieceLength As Integer, files As TorrentFile(), path As String, unused As Boolean)
            Me.New(buffer, CLng(pieceIndex) * pieceLength + CLng(blockIndex) * BlockSize, count, pieceLength, files, path)
        End Sub

    End Class

    ''' <summary>
    ''' A fixed row of bits, such as the pieces a peer has or the blocks of a cached piece.
    ''' </summary>
    Public Class BitField

        Private ReadOnly _bits As Boolean()

        Public Sub New(length As Integer)
            _bits = New Boolean(length - 1) {}
        End Sub

        Public ReadOnly Property Length As Integer
            Get
                Return _bits.Length
            End Get
        End Property

        Default Public Property Item(index As Integer) As Boolean
            Get
                Return _bits(index)
            End Get
            Set(value As Boolean)
                _bits(index) = value
            End Set
        End Property

        Public Sub SetRange(start As Integer, count As Integer, value As Boolean)
            For i = start To start + count - 1
                _bits(i) = value
            Next
        End Sub

        Public ReadOnly Property TrueCount As Integer
            Get
                Return _bits.Count(Function(b) b)
            End Get
        End Property

        Public ReadOnly Property AllTrue As Boolean
            Get
                Return TrueCount = Length
            End Get
        End Property

        ''' <summary>
        ''' The share of set bits, 0 to 100.
        ''' </summary>
        Public ReadOnly Property PercentComplete As Double
            Get
                Return If(Length = 0, 100.0, TrueCount * 100.0 / Length)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One thread that runs queued tasks in turn. Current is the engine's IO loop, on which every
    ''' piece writer call runs.
    ''' </summary>
    Public Class MainLoop

        Private Shared ReadOnly _current As New Lazy(Of MainLoop)(Function() New MainLoop("MonoTorrent IO loop"))

        Private ReadOnly _tasks As New Queue(Of Action)
        Private ReadOnly _thread As Thread

        Public Shared ReadOnly Property Current As MainLoop
            Get
                Return _current.Value
            End Get
        End Property

        Public Sub New(name As String)
            _thread = New Thread(AddressOf Run) With {.Name = name, .IsBackground = True}
            _thread.Start()
        End Sub

        Private Sub Run()
            Do
                Dim task As Action
                SyncLock _tasks
                    While _tasks.Count = 0
                        Monitor.Wait(_tasks)
                    End While
                    task = _tasks.Dequeue()
                End SyncLock
                task()
            Loop
        End Sub

        Public Sub Queue(task As Action)
            SyncLock _tasks
                _tasks.Enqueue(task)
                Monitor.Pulse(_tasks)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Runs task on the loop and waits for it; its exception is thrown here. Called on the
        ''' loop's own thread, it runs the task at once.
        ''' </summary>
        Public Sub QueueWait(task As Action)
            If Thread.CurrentThread Is _thread Then
                task()
                Return
            End If
            Dim failure As Exception = Nothing
            Using done As New ManualResetEventSlim(False)
                Queue(Sub()
                          Try
                              task()
                          Catch ex As Exception
                              failure = ex
                          Finally
                              done.Set()
                          End Try
                      End Sub)
                done.Wait()
            End Using
            If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
        End Sub

        ''' <summary>
        ''' Runs task on the loop every span for as long as it returns True.
        ''' </summary>
        Public Sub QueueTimeout(span As TimeSpan, task As Func(Of Boolean))
            Dim timer As Timer = Nothing
            timer = New Timer(Sub() Queue(Sub()
                                              If Not task() Then timer.Dispose()
                                          End Sub), Nothing, span, span)
        End Sub

    End Class

End Namespace

Namespace Client.PieceWriters

    ''' <summary>
    ''' Reads and writes pieces; writers chain by handing calls on to an inner writer.
    ''' </summary>
    Public MustInherit Class PieceWriter
        Implements IDisposable

        Public MustOverride Sub Close(path As String, files As TorrentFile())
        Public MustOverride Sub Flush(path As String, files As TorrentFile())
        Public MustOverride Sub Flush(path As String, files As TorrentFile(), pieceIndex As Integer)
        Public MustOverride Function Read(data As BufferedIO) As Integer
        Public MustOverride Sub Write(data As BufferedIO)

        ''' <summary>
        ''' Reads until all of data's Count bytes are in or a read brings nothing; returns the
        ''' bytes read.
        ''' </summary>
        Public Function ReadChunk(data As BufferedIO) As Integer
            Dim total = 0
            While total < data.Count
                Dim rest As New BufferedIO(New ArraySegment(Of Byte)(data.Buffer.Array, data.Buffer.Offset + total, data.Count - total),
                                           data.Offset + total, data.Count - total, data.PieceLength, data.Files, data.Path)
                Dim read = Me.Read(rest)
                If read <= 0 Then Exit While
                total += read
            End While
            Return total
        End Function

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    ''' <summary>
    ''' Writes pieces into the torrent's files, each at GenerateFilePath; keeps up to
    ''' maxOpenFiles streams open, closing the least recently used.
    ''' </summary>
    Public Class DiskWriter
        Inherits PieceWriter

        Private ReadOnly _maxOpenFiles As Integer
        Private ReadOnly _streams As New List(Of KeyValuePair(Of String, FileStream))

        Public Sub New()
            Me.New(10)
        End Sub

        Public Sub New(maxOpenFiles As Integer)
            _maxOpenFiles = maxOpenFiles
        End Sub

        Protected Overridable Function GenerateFilePath(file As TorrentFile, path As String) As String
            Return IO.Path.Combine(path, file.Path)
        End Function

        Private Function GetStream(file As TorrentFile, path As String) As FileStream
            Dim filePath = GenerateFilePath(file, path)
            Dim index = _streams.FindIndex(Function(s) s.Key = filePath)
            Dim entry As KeyValuePair(Of String, FileStream)
            If index >= 0 Then
                entry = _streams(index)
                _streams.RemoveAt(index)
            Else
                If _streams.Count >= _maxOpenFiles Then
                    _streams(0).Value.Dispose()
                    _streams.RemoveAt(0)
                End If
                Dim directory = IO.Path.GetDirectoryName(filePath)
                If directory <> "" Then IO.Directory.CreateDirectory(directory)
                entry = New KeyValuePair(Of String, FileStream)(filePath, New FileStream(filePath, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite))
            End If
            _streams.Add(entry)
            Return entry.Value
        End Function

        ''' <summary>
        ''' Calls action for each part of data that lies in one file: the stream, the position in
        ''' the file, the position in data and the byte count. Returns the sum of action's results.
        ''' </summary>
        Private Function ForEachFilePart(data As BufferedIO, action As Func(Of FileStream, Long, Integer, Integer, Integer)) As Integer
            Dim fileStart As Long = 0
            Dim total = 0
            SyncLock _streams
                For Each file In data.Files
                    Dim first = Math.Max(data.Offset, fileStart)
                    Dim last = Math.Min(data.Offset + data.Count, fileStart + file.Length)
                    If first < last Then
                        total += action(GetStream(file, data.Path), first - fileStart, CInt(first - data.Offset), CInt(last - first))
                    End If
                    fileStart += file.Length
                Next
            End SyncLock
            Return total
        End Function

        Public Overrides Sub Write(data As BufferedIO)
            ForEachFilePart(data, Function(stream, position, offset, count)
                                      stream.Position = position
                                      stream.Write(data.Buffer.Array, data.Buffer.Offset + offset, count)
                                      Return count
                                  End Function)
        End Sub

        ''' <summary>
        ''' Returns the bytes read; a part beyond the end of its file reads nothing.
        ''' </summary>
        Public Overrides Function Read(data As BufferedIO) As Integer
            Return ForEachFilePart(data, Function(stream, position, offset, count)
                                             stream.Position = position
                                             Dim done = 0
                                             Dim n As Integer
                                             Do
                                                 n = stream.Read(data.Buffer.Array, data.Buffer.Offset + offset + done, count - done)
                                                 done += n
                                             Loop While n > 0 AndAlso done < count
                                             Return done
                                         End Function)
        End Function

        Private Sub ForEachOpenStream(path As String, files As TorrentFile(), action As Action(Of Integer))
            SyncLock _streams
                Dim paths = files.Select(Function(f) GenerateFilePath(f, path)).ToList()
                For i = _streams.Count - 1 To 0 Step -1
                    If paths.Contains(_streams(i).Key) Then action(i)
                Next
            End SyncLock
        End Sub

        Public Overrides Sub Close(path As String, files As TorrentFile())
            ForEachOpenStream(path, files, Sub(i)
                                               _streams(i).Value.Dispose()
                                               _streams.RemoveAt(i)
                                           End Sub)
        End Sub

        Public Overrides Sub Flush(path As String, files As TorrentFile())
            ForEachOpenStream(path, files, Sub(i) _streams(i).Value.Flush())
        End Sub

        Public Overrides Sub Flush(path As String, files As TorrentFile(), pieceIndex As Integer)
            Flush(path, files.Where(Function(f) f.StartPieceIndex <= pieceIndex AndAlso pieceIndex <= f.EndPieceIndex).ToArray())
        End Sub

        Public Overrides Sub Dispose()
            SyncLock _streams
                _streams.ForEach(Sub(s) s.Value.Dispose())
                _streams.Clear()
            End SyncLock
            MyBase.Dispose()
        End Sub

    End Class

End Namespace
