' Caches torrent pieces in memory in front of another PieceWriter. It serves reads and absorbs
' writes per piece, and passes data to the inner writer only when a piece is evicted or ForceFlush
' runs. Read and Write both go through ProcessIO, which splits a byte range into per-piece
' CacheItem entries found or created by CacheKey. Each entry tracks which 16 KiB blocks hold real
' data and which are not yet written out. When the cache reaches its size limit, or on a
' ten-second timer started by the first IO, the lowest-rated item is evicted, flushed and its
' buffer reused. SafeRead requires that a Read or Write has already run, since that is what
' captures the main loop.
Imports log4net
Imports MonoTorrent.Client
Imports MonoTorrent.Common
Imports MonoTorrent.Client.PieceWriters
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Linq
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Diagnostics

Friend Class CacheDiskWriter
    Inherits PieceWriter

    ''' <summary>
    ''' Windows API that trims the process working set; it is only called when running on Windows,
    ''' after the cache has emptied.
    ''' </summary>
    Private Declare Function EmptyWorkingSet Lib "psapi.dll" ( _
    ByVal hProcess As IntPtr) As Boolean

    Private _innerWriter As PieceWriter
    ''' <summary>
    ''' Soft limit on cached pieces. Once it is reached, creating an item first tries to evict one,
    ''' but if the eviction candidate is hot the cache grows past it.
    ''' </summary>
    Private _MaxNormalCacheBlocks As Integer = 50
    Public Property MaxNormalCacheBlocks As Integer
        Get
            Return _MaxNormalCacheBlocks
        End Get
        Set(ByVal value As Integer)
            _MaxNormalCacheBlocks = value
        End Set
    End Property

    ''' <summary>
    ''' Keyed by file set and piece index only, so the path is not part of identity. Capacity is
    ''' sized in the constructor from the limit at that time, which is 50 by default, giving 200.
    ''' </summary>
    Private _cache As Dictionary(Of CacheKey, CacheItem)
    Protected ReadOnly Log As ILog = LoggingUtils.GetLog(Me.GetType())

    Private _itemCounter As Integer = 0

    Private _loop As MainLoop

    ''' <summary>
    ''' Called from ProcessIO on every read or write. The first call captures the current
    ''' MonoTorrent main loop and starts the ten-second GarbageCollect timer, which SafeRead later
    ''' depends on.
    ''' </summary>
    Private Sub EnsureMainLoop()
        If _loop Is Nothing Then
            _loop = MainLoop.Current
            _loop.QueueTimeout(TimeSpan.FromSeconds(10), AddressOf GarbageCollect)
        End If
    End Sub

    Private Function CreateCacheDictionary() As Dictionary(Of CacheKey, CacheItem)
        Return New Dictionary(Of CacheKey, CacheItem)(MaxNormalCacheBlocks * 4)
    End Function

    Public Sub New(ByVal innerWriter As PieceWriter)
        _cache = CreateCacheDictionary()
        If innerWriter Is Nothing Then
            Throw New ArgumentNullException("innerWriter", "innerWriter is nothing.")
        End If
        _innerWriter = innerWriter
    End Sub

    Private _disposed As Boolean
    ''' <summary>
    ''' Timer callback that evicts at most one item per tick. Returning True keeps the timeout
    ''' queued; after Dispose it returns False so the timer stops.
    ''' </summary>
    Private Function GarbageCollect() As Boolean
        If _disposed Then
            Return False
        End If

        If _cache.Count > 0 Then
            RecycleCacheItem()
            ' Only when the last item has just been evicted does it force a full collection and,
            ' on Windows, trim the working set to release the freed piece buffers.
            If _cache.Count = 0 Then
                ' 第2世代、第1世代、第0世代からなる全ヒープを強制的に集めます
                Call GC.Collect(0, GCCollectionMode.Forced)
                Call GC.Collect(1, GCCollectionMode.Forced)
                Call GC.Collect(2, GCCollectionMode.Forced)
                If Utils.IsRunningOnWindows Then EmptyWorkingSet(Process.GetCurrentProcess().Handle)
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Marks the writer as disposed so the next GarbageCollect tick ends the timer; nothing in this
    ''' override flushes cached dirty data.
    ''' </summary>
    Public Overrides Sub Dispose()
        MyBase.Dispose()
        _disposed = True
    End Sub

    Public Overrides Sub Close(ByVal path As String, ByVal files As TorrentFile())
        'Do not flush cache when TorrentManager closes files or engine closes all files
        'to adapt PlayWhileDownload algorithm
    End Sub

    Private Overloads Sub Flush(ByVal predicate As Func(Of CacheItem, Boolean))
        'Do not flush cache when TorrentManager closes files or engine closes all files
        'to adapt PlayWhileDownload algorithm
    End Sub

    ''' <summary>
    ''' Dirty data therefore reaches the inner writer only through eviction, ForceFlush, or the
    ''' one-byte read handled in Read.
    ''' </summary>
    Public Overrides Sub Flush(ByVal path As String, ByVal files As TorrentFile())
        'Do not flush cache when TorrentManager closes files or engine closes all files
        'to adapt PlayWhileDownload algorithm
    End Sub

    Public Overrides Sub Flush(ByVal path As String, ByVal files As TorrentFile(), ByVal pieceIndex As Integer)
        'Do not flush cache when TorrentManager closes files or engine closes all files
        'to adapt PlayWhileDownload algorithm
    End Sub

    ''' <summary>
    ''' Writes an item's dirty data to the inner writer, then clears the dirty bits and asks the
    ''' inner writer to flush that piece. Items with nothing dirty are skipped.
    ''' </summary>
    Private Sub FlushCache(ByVal item As CacheItem)
        If item.DirtyParts.TrueCount <= 0 Then
            Return
        End If
        ' A whole-piece write is used only when every block is valid. Otherwise invalid blocks may
        ' still hold bytes from a recycled buffer, so only the dirty blocks are written, one by
        ' one.
        If item.ValidParts.TrueCount = item.ValidParts.Length Then
            'flush all if possible to increase write performance
            _innerWriter.Write(item.CreateBufferedIO())
        Else
            For i = 0 To item.DirtyParts.Length - 1
                If item.DirtyParts(i) Then
                    _innerWriter.Write(item.CreateBufferedIO(i))
                End If
            Next
        End If

        ' Clearing the dirty bits means a later flush or eviction of the same item will not write
        ' these blocks again.
        item.DirtyParts.SetRange(0, item.DirtyParts.Length, False)

        _innerWriter.Flush(item.Path, item.Files, item.PieceIndex)
    End Sub

    ''' <summary>
    ''' Flushes every cached item without evicting it; items stay in the cache with their data still
    ''' valid.
    ''' </summary>
    Public Sub ForceFlush()
        _cache.Values.ForEach(AddressOf FlushCache)
    End Sub

    ''' <summary>
    ''' Evicts the lowest-rated item, since CompareTo orders by Rating, and returns its buffer for
    ''' reuse, or Nothing if that item is still hot. Hot items rate Integer.MaxValue, so a hot
    ''' minimum means no colder item ranked below it. Min needs a non-empty cache; GarbageCollect
    ''' checks Count first.
    ''' </summary>
    Private Function RecycleCacheItem() As Byte()
        Dim item = _cache.Values.Min()
        If item.IsHot() Then
            Return Nothing
        End If
        ' The key is rebuilt from the item's files and piece index, which matches by sequence
        ' equality the key it was stored under.
        _cache.Remove(New CacheKey(item.Files, item.PieceIndex))
        FlushCache(item)
        Return item.Buffer
    End Function

    Private Function CreateCacheItem(ByVal files As TorrentFile(), _
                                     ByVal path As String, _
                                     ByVal pieceIndex As Integer, _
                                     ByVal pieceLength As Integer, _
                                     ByVal readFromBase As Boolean, _
                                     Optional ByVal insertToCache As Boolean = True) As CacheItem
        Dim pieceBuffer As Byte() = Nothing

        ' At the limit, try to reuse an evicted buffer. One shorter than this piece is discarded;
        ' for example, a 16384-byte buffer cannot hold a 32768-byte piece.
        If _cache.Count >= MaxNormalCacheBlocks Then
            pieceBuffer = RecycleCacheItem()
            If pieceBuffer IsNot Nothing AndAlso _
               pieceBuffer.Length < pieceLength Then
                'we can't reuse this buffer
                pieceBuffer = Nothing
            End If
        End If

        If pieceBuffer Is Nothing Then
            pieceBuffer = New Byte(pieceLength - 1) {}
        End If

        _itemCounter += 1

        Dim itm = New CacheItem(_itemCounter, pieceBuffer, files, path, pieceIndex, pieceLength)
        ' A new item starts at half the average BaseScore of the current cache, so it ranks below
        ' the average existing item. For example, scores 4 and 8 give (12 / 2) * 0.5 = 3. Its
        ' LastAccessedTime stays at the default, so it is not hot and its Rating is its BaseScore
        ' until a hit.
        If _cache.Count > 0 Then
            itm.BaseScore = CInt((_cache.Values.Sum(Function(item As CacheItem) item.BaseScore) / _cache.Count * 0.5))
        End If

        ' For reads the whole piece is loaded up front and marked valid. For writes nothing is
        ' valid yet, so leftover bytes in a recycled buffer are never treated as data.
        If readFromBase Then
            _innerWriter.ReadChunk(itm.CreateBufferedIO())
        End If

        itm.ValidParts.SetRange(0, itm.ValidParts.Length, readFromBase)
        itm.DirtyParts.SetRange(0, itm.DirtyParts.Length, False)

        ' Uncached reads build a temporary item that is not stored, though creating it may still
        ' have evicted another item.
        If insertToCache Then
            _cache.Add(New CacheKey(files, pieceIndex), itm)
        End If

        Return itm
    End Function

    ''' <summary>
    ''' Note that pieceLength precedes pieceIndex here, the reverse of CreateCacheItem. A hit raises
    ''' the item's BaseScore and refreshes its access time, making it hot for ten seconds.
    ''' </summary>
    Private Function GetOrCreateCacheItem(ByVal files As TorrentFile(), _
                                          ByVal path As String, _
                                          ByVal pieceLength As Integer, _
                                          ByVal pieceIndex As Integer, _
                                          ByVal readFromBase As Boolean, _
                                          Optional ByVal insertToCache As Boolean = True) As CacheItem
        Dim itm As CacheItem = Nothing
        Dim key As New CacheKey(files, pieceIndex)

        If _cache.TryGetValue(key, itm) Then
            itm.CacheHit()
        Else
            itm = CreateCacheItem(files, _
                                  path, _
                                  pieceIndex, _
                                  pieceLength, _
                                  readFromBase, _
                                  insertToCache)
        End If

        Return itm
    End Function

    ''' <summary>
    ''' Splits the absolute byte range of data into per-piece chunks, gets or creates each piece's
    ''' item, and lets processCallback copy between the item buffer and the caller's buffer. The
    ''' callback receives the item, the slice of the item buffer for this chunk, and the number of
    ''' bytes done so far, which is the offset into data.Buffer. It returns the bytes handled, and
    ''' zero stops the loop.
    ''' </summary>
    Private Function ProcessIO(ByVal data As BufferedIO, _
                               ByVal readFromBase As Boolean, _
                               ByVal processCallback As Func(Of CacheItem, ArraySegment(Of Byte), Integer, Integer), _
                               Optional ByVal insertToCache As Boolean = True) As Integer
        'assure main loop is working
        EnsureMainLoop()

        Dim pos As Long = data.Offset
        Dim toProcess = data.Count
        Dim accProcess As Integer = 0

        Dim itm As CacheItem
        Dim bytesProcessed As Integer
        Dim blockOffset As Integer
        While toProcess > 0
            itm = GetOrCreateCacheItem(data.Files, _
                                       data.Path, _
                                       data.PieceLength, _
                                       CInt((pos \ data.PieceLength)), _
                                       readFromBase, _
                                       insertToCache)
            ' Example: PieceLength 32768, Offset 30000 and Count 5000 give piece 0 at offset 30000
            ' for Min(5000, 32768 - 30000) = 2768 bytes, then piece 1 at offset 0 for the
            ' remaining 2232.
            blockOffset = CInt((pos Mod data.PieceLength))
            ' DataLength, not PieceLength, bounds the chunk, so the shorter last piece is never
            ' overrun.
            bytesProcessed = Math.Min(toProcess, itm.DataLength - blockOffset)

            Dim processedCount = processCallback.Invoke(itm, _
                                           New ArraySegment(Of Byte)(itm.Buffer, blockOffset, bytesProcessed), _
                                           accProcess)
            If processedCount = 0 Then
                Exit While
            End If
            accProcess += processedCount
            pos += processedCount
            toProcess -= processedCount
        End While
        ' ActualCount is increased rather than set, so any count already on data is kept.
        data.ActualCount += accProcess
        Return accProcess
    End Function

    ''' <summary>
    ''' Runs Read on the main loop via QueueWait and returns its result. It needs a prior Read or
    ''' Write to have set _loop, otherwise it throws.
    ''' </summary>
    Public Overloads Function SafeRead(ByVal data As BufferedIO, ByVal cached As Boolean) As Integer
        Dim returnValue = 0
        If _loop Is Nothing Then
            Throw New InvalidOperationException("IO Loop is not initialized")
        End If

        _loop.QueueWait(Sub()
                            returnValue = Read(data, cached)
                        End Sub)
        Return returnValue
    End Function

    Public Overrides Function Read(ByVal data As BufferedIO) As Integer
        Return Read(data, True)
    End Function

    Public Overloads Function Read(ByVal data As BufferedIO, ByVal cached As Boolean) As Integer
        ' A one-byte request at offset zero is treated as a signal to flush all dirty data;
        ' nothing is copied and zero is returned.
        If data.Offset = 0 AndAlso data.Count = 1 Then
            ForceFlush()
            Return Nothing
        End If

        ' Items created here were already read in full by CreateCacheItem, so the partial-validity
        ' branch below matters for items first created by Write.
        Return ProcessIO(data, _
                         readFromBase:=True, _
                         processCallback:=Function(item As CacheItem, buf As ArraySegment(Of Byte), bytesProcessed As Integer)
                                              If item.ValidParts.TrueCount < item.ValidParts.Length Then
                                                  ' With no valid block, the whole piece is read at
                                                  ' once. Otherwise only the invalid blocks
                                                  ' overlapping the requested slice are read, which
                                                  ' leaves blocks written by Write untouched.
                                                  If item.ValidParts.TrueCount = 0 Then
                                                      'read whole
                                                      _innerWriter.ReadChunk(item.CreateBufferedIO())
                                                      item.ValidParts.SetRange(0, item.ValidParts.Length, True)
                                                  Else
                                                      'read part
                                                      Dim firstBlock As Integer = buf.Offset \ CacheItem.FULL_BLOCK_SIZE
                                                      ' Block span of the slice: offset 20000 and count
                                                      ' 20000 cover bytes 20000 to 39999, which are blocks
                                                      ' 1 to 2 with 16384-byte blocks.
                                                      Dim lastBlock As Integer = (buf.Offset + buf.Count - 1) \ CacheItem.FULL_BLOCK_SIZE
                                                      For block As Integer = firstBlock To lastBlock
                                                          If item.ValidParts(block) = False Then
                                                              _innerWriter.ReadChunk(item.CreateBufferedIO(block))
                                                              item.ValidParts.SetRange(block, 1, True)
                                                          End If
                                                      Next
                                                  End If
                                              End If

                                              Buffer.BlockCopy(buf.Array, buf.Offset, data.Buffer.Array, (data.Buffer.Offset + bytesProcessed), buf.Count)
                                              Return buf.Count
                                          End Function, insertToCache:=cached)
    End Function

    ''' <summary>
    ''' Write never reads from the inner writer; it copies into the piece buffer and leaves the data
    ''' dirty until eviction or ForceFlush. SetDirty and SetValid require each chunk to start on a
    ''' 16 KiB block boundary and, unless it reaches the piece end, to be whole blocks, so unaligned
    ''' writes throw.
    ''' </summary>
    Public Overrides Sub Write(ByVal data As BufferedIO)
        ProcessIO(data, False, Function(item As CacheItem, buf As ArraySegment(Of Byte), bytesProcessed As Integer)
                                   Buffer.BlockCopy(data.Buffer.Array, _
                                                    data.Buffer.Offset + bytesProcessed, _
                                                    buf.Array, _
                                                    buf.Offset, _
                                                    buf.Count)
                                   item.SetDirty(buf.Offset, buf.Count, True)
                                   item.SetValid(buf.Offset, buf.Count, True)
                                   Return buf.Count
                               End Function, True)
    End Sub

    ''' <summary>
    ''' One cached piece: its buffer, which may be longer than the piece if recycled, its real
    ''' DataLength, and per-block bit fields for which blocks hold data (ValidParts) and which still
    ''' need writing (DirtyParts).
    ''' </summary>
    Private Class CacheItem
        Implements IComparable(Of CacheItem)

        Const CACHE_HOT_DURATION As Integer = 10
        Const CACHE_HOT_DURATION_COEFF As Integer = 8
        ''' <summary>
        ''' 16384 bytes; every block index and bit in ValidParts and DirtyParts is measured in this
        ''' size.
        ''' </summary>
        Public Const FULL_BLOCK_SIZE As Integer = 2 ^ 14

        Private _buffer As Byte()
        Private _itemId As Integer
        Private _files As TorrentFile()
        Private _path As String
        Private _pieceIndex As Integer
        Private _pieceLength As Integer

        Public ReadOnly Property DirtyParts As BitField
            Get
                Return _dirtyParts
            End Get
        End Property
        Public Property ItemId As Integer
            Get
                Return _itemId
            End Get
            Private Set(ByVal value As Integer)
                _itemId = value
            End Set
        End Property
        Public Property Buffer As Byte()
            Get
                Return _buffer
            End Get
            Private Set(ByVal value As Byte())
                _buffer = value
            End Set
        End Property
        Public Property BaseScore As Integer
        Public Property LastAccessedTime As DateTime
        Public Property Files() As TorrentFile()
            Get
                Return _files
            End Get
            Private Set(ByVal value As TorrentFile())
                _files = value
            End Set
        End Property
        Public Property Path() As String
            Get
                Return _path
            End Get
            Private Set(ByVal value As String)
                _path = value
            End Set
        End Property
        Public Property PieceIndex() As Integer
            Get
                Return _pieceIndex
            End Get
            Set(ByVal value As Integer)
                _pieceIndex = value
            End Set
        End Property
        Public Property PieceLength() As Integer
            Get
                Return _pieceLength
            End Get
            Set(ByVal value As Integer)
                _pieceLength = value
            End Set
        End Property


        ''' <summary>
        ''' Hot means accessed within the last ten seconds; an item never hit has the default access
        ''' time and is not hot.
        ''' </summary>
        Public Function IsHot() As Boolean
            Return (DateTime.Now - LastAccessedTime).TotalSeconds < CACHE_HOT_DURATION
        End Function


        Public Sub New(ByVal itemId As Integer, _
                       ByVal buffer As Byte(), _
                       ByVal files As TorrentFile(), _
                       ByVal path As String, _
                       ByVal pieceIndex As Integer, _
                       ByVal pieceLength As Integer)
            If buffer Is Nothing OrElse buffer.Length = 0 Then
                Throw New ArgumentException("buffer is nothing or empty.", "buffer")
            End If
            If files Is Nothing OrElse files.Length = 0 Then
                Throw New ArgumentException("files is nothing or empty.", "files")
            End If
            If String.IsNullOrEmpty(path) Then
                Throw New ArgumentException("path is nothing or empty.", "path")
            End If
            Me.ItemId = itemId
            Me.Buffer = buffer
            Me.Files = files
            Me.Path = path
            Me.PieceIndex = pieceIndex
            Me.PieceLength = pieceLength

            ' Only the piece matching the highest EndPieceIndex among the files can be short. Its
            ' length is the total file length modulo pieceLength; for example, 100000 bytes with
            ' 32768-byte pieces gives 100000 - 98304 = 1696. A zero remainder, or any other piece,
            ' falls through to the full pieceLength.
            If pieceIndex = files.Max(Function(f As TorrentFile)
                                          Return f.EndPieceIndex
                                      End Function) Then
                _dataLength = CInt(files.Sum(Function(f As TorrentFile)
                                                 Return f.Length
                                             End Function) Mod pieceLength)
            End If

            If _dataLength = 0 Then
                _dataLength = pieceLength
            End If
            ' One bit per block, rounded up: a DataLength of 40000 gives Ceiling(40000 / 16384) =
            ' 3 bits.
            _validParts = New BitField(CInt(Math.Ceiling(DataLength / FULL_BLOCK_SIZE)))
            _dirtyParts = New BitField(CInt(Math.Ceiling(DataLength / FULL_BLOCK_SIZE)))
        End Sub
        Public Sub CacheHit()
            Me.BaseScore += 1
            Me.LastAccessedTime = DateTime.Now
        End Sub
        ''' <summary>
        ''' Eviction priority; lower is evicted first, and the cut-off is 10 * (8 / 4) = 20 seconds
        ''' idle. Hot items get Integer.MaxValue, and items idle past 20 seconds get the full
        ''' BaseScore. In between, the score is scaled by Min((20 - idle) / 8, 1); for example, idle
        ''' 16 gives 0.5 * BaseScore and idle 12 gives the full BaseScore.
        ''' </summary>
        Public ReadOnly Property Rating As Integer
            Get
                If IsHot() Then
                    Return Integer.MaxValue
                End If

                Dim idleSeconds = (DateTime.Now - LastAccessedTime).TotalSeconds
                If idleSeconds > CACHE_HOT_DURATION * (CACHE_HOT_DURATION_COEFF / 4) Then
                    Return BaseScore
                End If

                Return CInt(Math.Min(((CACHE_HOT_DURATION * (CACHE_HOT_DURATION_COEFF / 4)) - idleSeconds) / CACHE_HOT_DURATION_COEFF, 1) * BaseScore)
            End Get
        End Property
        ''' <summary>
        ''' Ascending by Rating, which lets Values.Min() in RecycleCacheItem pick the eviction
        ''' candidate.
        ''' </summary>
        Public Function CompareTo(ByVal other As CacheItem) As Integer Implements IComparable(Of CacheItem).CompareTo
            Return Me.Rating - other.Rating
        End Function


        Private _dataLength As Integer
        Public ReadOnly Property DataLength As Integer
            Get
                Return _dataLength
            End Get
        End Property


        ''' <summary>
        ''' Covers the whole piece's real data, from the buffer start for DataLength bytes, not the
        ''' full buffer length.
        ''' </summary>
        Public Function CreateBufferedIO() As BufferedIO
            Dim segment As New ArraySegment(Of Byte)(Buffer, 0, DataLength)
            Return New BufferedIO(segment, PieceIndex, 0, DataLength, PieceLength, Files, Path, False)
        End Function

        ''' <summary>
        ''' Covers one block. Every block but the last is 16384 bytes, and the last is DataLength
        ''' mod 16384, or a full block when that is zero; for example, DataLength 40000 gives a last
        ''' block of 40000 - 32768 = 7232.
        ''' </summary>
        Public Function CreateBufferedIO(ByVal blockIndex As Integer) As BufferedIO
            If blockIndex < 0 OrElse blockIndex > ValidParts.Length - 1 Then
                Throw New ArgumentOutOfRangeException("blockIndex")
            End If

            Dim sz As Integer
            If blockIndex < ValidParts.Length - 1 Then
                sz = FULL_BLOCK_SIZE
            Else
                sz = DataLength Mod FULL_BLOCK_SIZE
                If sz = 0 Then
                    sz = FULL_BLOCK_SIZE
                End If
            End If

            Dim bufferSegment As New ArraySegment(Of Byte)(Buffer, FULL_BLOCK_SIZE * blockIndex, sz)

            Return New BufferedIO(bufferSegment, PieceIndex, blockIndex, sz, PieceLength, Files, Path, False)
        End Function

        Private _validParts As BitField
        Public ReadOnly Property ValidParts As BitField
            Get
                Return _validParts
            End Get
        End Property

        Private _dirtyParts As BitField

        ''' <summary>
        ''' Converts a byte range to block bits. The start must be block-aligned and the length must
        ''' be whole blocks unless the range reaches DataLength. The block count rounds up, so a
        ''' tail of 7232 bytes sets one bit.
        ''' </summary>
        Private Sub SetBits(ByVal bitField As BitField, ByVal dataStart As Integer, ByVal length As Integer, ByVal isValid As Boolean)
            If dataStart Mod FULL_BLOCK_SIZE > 0 Then
                Throw New ArgumentException("dataStart must be at block boundary.", "dataStart")
            End If

            If dataStart + length < DataLength AndAlso _
               length Mod FULL_BLOCK_SIZE > 0 Then
                Throw New ArgumentException("Partial block can't be accepted", "dataLength")
            End If

            bitField.SetRange(dataStart \ FULL_BLOCK_SIZE, _
                              CInt(Math.Ceiling(length / FULL_BLOCK_SIZE)), _
                              isValid)

        End Sub

        Public Sub SetValid(ByVal dataStart As Integer, ByVal dataLength As Integer, ByVal isValid As Boolean)
            SetBits(ValidParts, dataStart, dataLength, isValid)
        End Sub

        Public Sub SetDirty(ByVal dataStart As Integer, ByVal dataLength As Integer, ByVal isDirty As Boolean)
            SetBits(DirtyParts, dataStart, dataLength, isDirty)
        End Sub
    End Class

    Private Structure CacheKey
        Implements IEquatable(Of CacheKey)
        Public Property PieceIndex() As Integer
        Public Property Files() As TorrentFile()

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If Not TypeOf obj Is CacheKey Then
                Return False
            End If
            Return Me.Equals(DirectCast(obj, CacheKey))
        End Function
        ''' <summary>
        ''' Keys match when the piece index is equal and the file arrays hold the same files in the
        ''' same order, so two distinct arrays with identical contents address the same cache entry.
        ''' </summary>
        Public Overloads Function Equals(ByVal other As CacheKey) As Boolean Implements IEquatable(Of CacheKey).Equals
            If Me.PieceIndex <> other.PieceIndex OrElse _
                Not Me.Files.SequenceEqual(other.Files) Then
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' XOR of the piece index with all file hashes. Equal sequences give equal hashes, as
        ''' Equals requires, though reordered arrays also collide.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return PieceIndex Xor Files.Aggregate(0, Function(x As Integer, f As TorrentFile)
                                                         Return x Xor f.GetHashCode()
                                                     End Function)
        End Function

        ''' <summary>
        ''' Missing or empty file arrays are rejected, since Equals, GetHashCode and ToString all
        ''' enumerate Files.
        ''' </summary>
        Public Sub New(ByVal files As TorrentFile(), ByVal pieceIndex As Integer)
            If files Is Nothing OrElse files.Length = 0 Then
                Throw New ArgumentException("files is nothing or empty.", "files")
            End If
            Me.PieceIndex = pieceIndex
            Me.Files = files
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("{0}, {1}", Me.Files.FirstOrDefault(), Me.PieceIndex)
        End Function
    End Structure
End Class
