Imports MonoTorrent.Client
Imports MonoTorrent.Common
Imports TalvoMex.I264Player.MediaReceiver

''' <summary>
''' The BitTorrent cache writers of 010, chained as the receiver chains them: CacheDiskWriter over
''' LoggingDiskWriter over ObfuscatedFileNameDiskWriter, whose files CacheManager places.
''' </summary>
Public Class BitTorrentCacheTests

    ''' <summary>
    ''' 64 KiB pieces, so a 16384-byte block with blockIndex 1 covers bytes 16384 to 32767 of its
    ''' piece.
    ''' </summary>
    Private Const PieceLength As Integer = 65536

    ''' <summary>
    ''' A one-file torrent file of the given length with a name no other test uses.
    ''' </summary>
    Private Shared Function NewFiles(length As Long) As TorrentFile()
        ' The piece range ends at (length - 1) \ PieceLength: PieceLength + 1000 bytes gives 66535
        ' \ 65536 = 1, so pieces 0 and 1, and exactly 2 * PieceLength gives 1 as well.
        Return {New TorrentFile(Guid.NewGuid().ToString("N") & ".mkv", length, 0, CInt((length - 1) \ PieceLength))}
    End Function

    Private Shared Function Pattern(length As Integer, seed As Integer) As Byte()
        ' 251 is prime and does not divide 7, so the bytes repeat only every 251 positions and
        ' each seed gives different contents; seed 3 starts 3, 10, 17. A block written to the
        ' wrong offset therefore fails the comparisons.
        Return Enumerable.Range(0, length).Select(Function(i) CByte((i * 7 + seed) Mod 251)).ToArray()
    End Function

    Private Shared Function PieceIO(buffer As Byte(), files As TorrentFile(), pieceIndex As Integer, blockIndex As Integer, count As Integer) As BufferedIO
        ' Only the first count bytes of buffer take part; pieceIndex and blockIndex place them in
        ' the file.
        Return New BufferedIO(New ArraySegment(Of Byte)(buffer, 0, count), pieceIndex, blockIndex, count, PieceLength, files, "movies", False)
    End Function

    <Fact>
    Public Sub WritesStayInMemoryUntilAOneByteReadAtOffsetZeroFlushesThemToTheCacheFile()
        Dim disk As New ObfuscatedFileNameDiskWriter()
        Dim cache As New CacheDiskWriter(New LoggingDiskWriter(disk))
        Dim files = NewFiles(PieceLength + 1000)
        Dim data = Pattern(PieceLength + 1000, 3)
        Try
            ' The whole pattern is written in one call from offset 0, across both pieces.
            cache.Write(New BufferedIO(New ArraySegment(Of Byte)(data), 0, data.Length, PieceLength, files, "movies"))
            Dim cacheFile = disk.GetFilePath(files(0))
            Assert.Equal(Path.Combine(CacheManager.CacheDirectory, ObfuscatedFileNameDiskWriter.ObfuscateFileName(files(0))), cacheFile)
            ' The cache file exists but is still empty, so the write is held in memory.
            Assert.Equal(0L, New FileInfo(cacheFile).Length)

            Dim read(data.Length - 1) As Byte
            ' ReadChunk returns every byte straight from the cache before anything reaches disk.
            Assert.Equal(data.Length, cache.ReadChunk(New BufferedIO(New ArraySegment(Of Byte)(read), 0, read.Length, PieceLength, files, "movies")))
            Assert.Equal(data, read)

            ' This one-byte read at piece 0, block 0 is the one the test expects to flush the
            ' cache. After Close, the file holds the full data.
            Assert.Equal(0, cache.Read(PieceIO(New Byte(0) {}, files, 0, 0, 1)))
            disk.Close("", files)
            Assert.Equal(data, File.ReadAllBytes(cacheFile))
        Finally
            cache.Dispose()
            disk.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ACacheAtCapacityEvictsItsColdPieceToDisk()
        Dim disk As New ObfuscatedFileNameDiskWriter()
        ' With room for one block, writing piece 1 has to push piece 0 out of the cache.
        Dim cache As New CacheDiskWriter(disk) With {.MaxNormalCacheBlocks = 1}
        Dim files = NewFiles(2 * PieceLength)
        Dim first = Pattern(PieceLength, 1)
        Try
            cache.Write(PieceIO(first, files, 0, 0, PieceLength))
            cache.Write(PieceIO(Pattern(PieceLength, 2), files, 1, 0, PieceLength))
            disk.Close("", files)
            ' ReadAllBytes reads the whole file, so the equality also checks that the file is
            ' exactly PieceLength long, which means piece 1 has not reached disk.
            Assert.Equal(first, File.ReadAllBytes(disk.GetFilePath(files(0))))
        Finally
            cache.Dispose()
            disk.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub AReadOfAPartlyWrittenPieceTakesTheMissingBlocksFromDisk()
        Dim disk As New ObfuscatedFileNameDiskWriter()
        Dim files = NewFiles(PieceLength)
        Dim onDisk = Pattern(PieceLength, 5)
        ' The full piece is put on disk and closed before the cache exists, so the cache starts
        ' empty over a complete file.
        disk.Write(PieceIO(onDisk, files, 0, 0, PieceLength))
        disk.Close("", files)
        Dim cache As New CacheDiskWriter(disk)
        Try
            Dim block = Pattern(16384, 9)
            cache.Write(PieceIO(block, files, 0, 1, block.Length))

            Dim read(PieceLength - 1) As Byte
            ' Bytes 16384 to 32767 must come from the cached block, and every other byte from
            ' disk.
            cache.ReadChunk(PieceIO(read, files, 0, 0, PieceLength))

            ' ToArray copies onDisk, so the expected piece is the disk contents with that one
            ' block replaced.
            Dim expected = onDisk.ToArray()
            Array.Copy(block, 0, expected, 16384, block.Length)
            Assert.Equal(expected, read)
        Finally
            cache.Dispose()
            disk.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ACacheFileNameDependsOnlyOnPathAndLength()
        Dim a = ObfuscatedFileNameDiskWriter.ObfuscateFileName(New TorrentFile("a.mkv", 100, 0, 0))
        ' Only the piece range differs here, and it leaves the name unchanged.
        Assert.Equal(a, ObfuscatedFileNameDiskWriter.ObfuscateFileName(New TorrentFile("a.mkv", 100, 3, 3)))
        Assert.NotEqual(a, ObfuscatedFileNameDiskWriter.ObfuscateFileName(New TorrentFile("a.mkv", 101, 0, 0)))
        Assert.EndsWith(".data", a)
        ' No "/" means the name is a single file name directly inside the cache directory.
        Assert.DoesNotContain("/", a)
    End Sub

    <Fact>
    Public Sub ReleasingDiskSpaceDeletesOtherCacheFilesButNotPlacedOnes()
        Dim placed = CacheManager.LocateCacheFile(Guid.NewGuid().ToString("N") & ".data")
        Dim other = Path.Combine(CacheManager.CacheDirectory, Guid.NewGuid().ToString("N") & ".data")
        File.WriteAllBytes(other, {1, 2, 3})

        ' Long.MaxValue asks for more space than any disk has, so every cache file other than the
        ' placed one may be removed.
        CacheManager.ReleaseDiskSpaceForFile(placed, Long.MaxValue)

        Assert.True(File.Exists(placed))
        Assert.False(File.Exists(other))
    End Sub

End Class
