' Stand-in for MonoTorrent (old 0.x API): torrents, their files and the small helpers the project
' uses from MonoTorrent.Common.
Imports System.Security.Cryptography
Imports MonoTorrent.BEncoding

Namespace Common

    ''' <summary>
    ''' One file of a torrent: its path inside the torrent, its length and the pieces it spans.
    ''' </summary>
    Public Class TorrentFile

        Public ReadOnly Property Path As String
        Public ReadOnly Property Length As Long
        Public ReadOnly Property StartPieceIndex As Integer
        Public ReadOnly Property EndPieceIndex As Integer

        Public Sub New(path As String, length As Long, startPieceIndex As Integer, endPieceIndex As Integer)
            Me.Path = path
            Me.Length = length
            Me.StartPieceIndex = startPieceIndex
            Me.EndPieceIndex = endPieceIndex
        End Sub

        Public Overrides Function ToString() As String
            Return Path
        End Function

    End Class

    ''' <summary>
    ''' A torrent read from its bencoded metadata: files, piece length, SHA1 piece hashes and the
    ''' info hash that names it to trackers and peers.
    ''' </summary>
    Public Class Torrent

        Private ReadOnly _pieceHashes As Byte()

        Public ReadOnly Property Name As String
        Public ReadOnly Property PieceLength As Integer
        Public ReadOnly Property Files As TorrentFile()
        Public ReadOnly Property Size As Long
        Public ReadOnly Property InfoHash As Byte()
        ''' <summary>
        ''' The URLs of all tiers are flattened into one array in tier order, whereas MonoTorrent
        ''' keeps them as a collection of tiers.
        ''' </summary>
        Public ReadOnly Property AnnounceUrls As String()

        Public ReadOnly Property PieceCount As Integer
            Get
                Return _pieceHashes.Length \ 20
            End Get
        End Property

        Private Sub New(dict As BEncodedDictionary)
            Dim info = DirectCast(dict("info"), BEncodedDictionary)
            Using sha As SHA1 = SHA1.Create()
                InfoHash = sha.ComputeHash(info.Encode())
            End Using
            Name = info("name").ToString()
            PieceLength = CInt(DirectCast(info("piece length"), BEncodedNumber).Number)
            _pieceHashes = DirectCast(info("pieces"), BEncodedString).TextBytes

            Dim entries As New List(Of KeyValuePair(Of String, Long))
            If info.ContainsKey("files") Then
                For Each f As BEncodedDictionary In DirectCast(info("files"), BEncodedList)
                    Dim parts = DirectCast(f("path"), BEncodedList).Select(Function(p) p.ToString())
                    entries.Add(New KeyValuePair(Of String, Long)(IO.Path.Combine(Name, IO.Path.Combine(parts.ToArray())), DirectCast(f("length"), BEncodedNumber).Number))
                Next
            Else
                entries.Add(New KeyValuePair(Of String, Long)(Name, DirectCast(info("length"), BEncodedNumber).Number))
            End If

            Dim start As Long = 0
            Files = entries.Select(Function(e)
                                       Dim file As New TorrentFile(e.Key, e.Value, CInt(start \ PieceLength), CInt(Math.Max(start, start + e.Value - 1) \ PieceLength))
                                       start += e.Value
                                       Return file
                                   End Function).ToArray()
            Size = start

            Dim urls As New List(Of String)
            If dict.ContainsKey("announce-list") Then
                For Each tier As BEncodedList In DirectCast(dict("announce-list"), BEncodedList)
                    urls.AddRange(tier.Select(Function(u) u.ToString()))
                Next
            ElseIf dict.ContainsKey("announce") Then
                urls.Add(dict("announce").ToString())
            End If
            AnnounceUrls = urls.ToArray()
        End Sub

        Public Shared Function Load(data As Byte()) As Torrent
            ' Missing keys throw KeyNotFoundException and wrongly typed values throw
            ' InvalidCastException here, where MonoTorrent reports bad metadata with
            ' TorrentException.
            Return New Torrent(DirectCast(BEncodedValue.Decode(data), BEncodedDictionary))
        End Function

        ''' <summary>
        ''' The length of a piece: PieceLength, but the last piece holds only the rest.
        ''' </summary>
        Public Function GetPieceLength(pieceIndex As Integer) As Integer
            Return CInt(Math.Min(PieceLength, Size - CLng(pieceIndex) * PieceLength))
        End Function

        ''' <summary>
        ''' True when the SHA1 hash of data's first count bytes is the torrent's hash for the piece.
        ''' </summary>
        Public Function IsValidPiece(pieceIndex As Integer, data As Byte(), count As Integer) As Boolean
            Dim hash As Byte()
            Using sha As SHA1 = SHA1.Create()
                hash = sha.ComputeHash(data, 0, count)
            End Using
            For i = 0 To 19
                If hash(i) <> _pieceHashes(pieceIndex * 20 + i) Then Return False
            Next
            Return True
        End Function

    End Class

    ''' <summary>
    ''' Makes a torrent's bencoded metadata from one file.
    ''' </summary>
    Public NotInheritable Class TorrentCreator

        Private Sub New()
        End Sub

        ''' <summary>
        ''' This stub makes single-file torrents only, from one static call, and puts every URL into
        ''' one tier. MonoTorrent's TorrentCreator, by contrast, is an object set up through its
        ''' properties.
        ''' </summary>
        Public Shared Function Create(filePath As String, pieceLength As Integer, announceUrls As IEnumerable(Of String)) As Byte()
            Dim hashes As New MemoryStream()
            Dim length As Long
            Using file = IO.File.OpenRead(filePath), sha As SHA1 = SHA1.Create()
                length = file.Length
                Dim piece(pieceLength - 1) As Byte
                Do
                    Dim count = 0
                    Dim n As Integer
                    Do
                        n = file.Read(piece, count, pieceLength - count)
                        count += n
                    Loop While n > 0 AndAlso count < pieceLength
                    If count = 0 Then Exit Do
                    hashes.Write(sha.ComputeHash(piece, 0, count), 0, 20)
                Loop
            End Using

            Dim info As New BEncodedDictionary()
            info("name") = New BEncodedString(IO.Path.GetFileName(filePath))
            info("length") = New BEncodedNumber(length)
            info("piece length") = New BEncodedNumber(pieceLength)
            info("pieces") = New BEncodedString(hashes.ToArray())

            Dim torrent As New BEncodedDictionary()
            torrent("info") = info
            Dim urls = announceUrls.ToList()
            If urls.Count > 0 Then
                torrent("announce") = New BEncodedString(urls(0))
                Dim tier As New BEncodedList()
                urls.ForEach(Sub(u) tier.Add(New BEncodedString(u)))
                Dim list As New BEncodedList()
                list.Add(tier)
                torrent("announce-list") = list
            End If
            Return torrent.Encode()
        End Function

    End Class

    ''' <summary>
    ''' Counts bytes and measures their rate: Tick, called after each AddDelta, renews Rate once
    ''' a second from the bytes added since the last renewal.
    ''' </summary>
    Public Class SpeedMonitor

        Private ReadOnly _syncRoot As New Object
        Private _total As Long
        Private _sinceUpdate As Long
        Private _lastUpdate As DateTime = DateTime.UtcNow
        Private _rate As Integer

        Public Sub AddDelta(bytes As Long)
            SyncLock _syncRoot
                _total += bytes
                _sinceUpdate += bytes
            End SyncLock
        End Sub

        Public Sub Tick()
            SyncLock _syncRoot
                Dim elapsed = (DateTime.UtcNow - _lastUpdate).TotalSeconds
                If elapsed >= 1 Then
                    ' Rate covers only the last interval of one second or more, not a mean over
                    ' several intervals as in MonoTorrent's SpeedMonitor.
                    _rate = CInt(_sinceUpdate / elapsed)
                    _sinceUpdate = 0
                    _lastUpdate = DateTime.UtcNow
                End If
            End SyncLock
        End Sub

        Public ReadOnly Property Total As Long
            Get
                Return Threading.Interlocked.Read(_total)
            End Get
        End Property

        ''' <summary>
        ''' Bytes a second; a monitor that saw nothing for over two seconds reads 0.
        ''' </summary>
        Public ReadOnly Property Rate As Integer
            Get
                SyncLock _syncRoot
                    If (DateTime.UtcNow - _lastUpdate).TotalSeconds > 2 Then Return 0
                    Return _rate
                End SyncLock
            End Get
        End Property

    End Class

    Public Class MonoTorrentCollection(Of T)
        Inherits List(Of T)

        Public Sub New(capacity As Integer)
            MyBase.New(capacity)
        End Sub

    End Class

    Public Enum TorrentEvent
        None
        Started
        Stopped
        Completed
    End Enum

    ''' <summary>
    ''' MonoTorrent's Paused and Stopping states are missing here, so the numeric values need not
    ''' match the library's.
    ''' </summary>
    Public Enum TorrentState
        Stopped
        Hashing
        Downloading
        Seeding
        [Error]
    End Enum

End Namespace
