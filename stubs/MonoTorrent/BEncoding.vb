' Stand-in for MonoTorrent (old 0.x API): bencoding, as far as the project's tracker client
' (MonoTorrent.Udt/Client/UdtTrackerClient*.vb) and this engine's torrent files use it.
Imports System.Globalization
Imports System.Text

Namespace BEncoding

    ''' <summary>
    ''' Subclasses here write themselves to a stream, whereas MonoTorrent's BEncodedValue declares
    ''' Encode(buffer, offset) and LengthInBytes for subclasses to implement.
    ''' </summary>
    Public MustInherit Class BEncodedValue

        Public MustOverride Sub Encode(stream As Stream)

        Public Function Encode() As Byte()
            Using ms As New MemoryStream()
                Encode(ms)
                Return ms.ToArray()
            End Using
        End Function

        Public Shared Function Decode(data As Byte()) As BEncodedValue
            Using ms As New MemoryStream(data, False)
                Return Decode(ms)
            End Using
        End Function

        ''' <summary>
        ''' Reads exactly one value, byte by byte, so a stream carrying several values is left at
        ''' the start of the next one.
        ''' </summary>
        Public Shared Function Decode(stream As Stream) As BEncodedValue
            Return Decode(stream, ReadByteOrThrow(stream))
        End Function

        Public Shared Function Decode(Of T As BEncodedValue)(stream As Stream) As T
            Return DirectCast(Decode(stream), T)
        End Function

        Private Shared Function ReadByteOrThrow(stream As Stream) As Integer
            Dim b = stream.ReadByte()
            If b < 0 Then Throw New EndOfStreamException("The bencoded value ends early.")
            Return b
        End Function

        Private Shared Function ReadUntil(stream As Stream, terminator As Char) As String
            Dim sb As New StringBuilder()
            Dim b = ReadByteOrThrow(stream)
            While b <> AscW(terminator)
                sb.Append(ChrW(b))
                b = ReadByteOrThrow(stream)
            End While
            Return sb.ToString()
        End Function

        Private Shared Function Decode(stream As Stream, first As Integer) As BEncodedValue
            ' Malformed input throws InvalidDataException, EndOfStreamException or a parse
            ' exception from Long.Parse or Integer.Parse in this stub, where MonoTorrent throws
            ' its BEncodingException.
            Select Case first
                Case AscW("d"c)
                    Dim dict As New BEncodedDictionary()
                    Dim b = ReadByteOrThrow(stream)
                    While b <> AscW("e"c)
                        Dim key = TryCast(Decode(stream, b), BEncodedString)
                        If key Is Nothing Then Throw New InvalidDataException("A dictionary key is not a string.")
                        ' Keys that arrive out of order are accepted and re-sorted, and a repeated
                        ' key keeps its last value, whereas MonoTorrent's strict decoding rejects
                        ' unsorted keys.
                        dict(key) = Decode(stream)
                        b = ReadByteOrThrow(stream)
                    End While
                    Return dict
                Case AscW("l"c)
                    Dim list As New BEncodedList()
                    Dim b = ReadByteOrThrow(stream)
                    While b <> AscW("e"c)
                        list.Add(Decode(stream, b))
                        b = ReadByteOrThrow(stream)
                    End While
                    Return list
                Case AscW("i"c)
                    Return New BEncodedNumber(Long.Parse(ReadUntil(stream, "e"c), CultureInfo.InvariantCulture))
                Case AscW("0"c) To AscW("9"c)
                    Dim length = Integer.Parse(ChrW(first) & ReadUntil(stream, ":"c), CultureInfo.InvariantCulture)
                    Return New BEncodedString(Client.PeerConnection.ReadFully(stream, length))
                Case Else
                    Throw New InvalidDataException(String.Format("Unexpected byte {0} in bencoded data.", first))
            End Select
        End Function

        Protected Shared Sub WriteAscii(stream As Stream, text As String)
            Dim bytes = Encoding.ASCII.GetBytes(text)
            stream.Write(bytes, 0, bytes.Length)
        End Sub

    End Class

    ''' <summary>
    ''' A byte string; Text reads it as UTF-8. Strings compare and sort by their bytes.
    ''' </summary>
    Public Class BEncodedString
        Inherits BEncodedValue
        Implements IComparable(Of BEncodedString)

        Public ReadOnly Property TextBytes As Byte()

        Public Sub New(bytes As Byte())
            TextBytes = bytes
        End Sub

        Public Sub New(text As String)
            Me.New(Encoding.UTF8.GetBytes(text))
        End Sub

        Public ReadOnly Property Text As String
            Get
                Return Encoding.UTF8.GetString(TextBytes)
            End Get
        End Property

        Public Shared Widening Operator CType(text As String) As BEncodedString
            Return New BEncodedString(text)
        End Operator

        Public Overrides Sub Encode(stream As Stream)
            WriteAscii(stream, TextBytes.Length.ToString(CultureInfo.InvariantCulture) & ":")
            stream.Write(TextBytes, 0, TextBytes.Length)
        End Sub

        Public Function CompareTo(other As BEncodedString) As Integer Implements IComparable(Of BEncodedString).CompareTo
            For i = 0 To Math.Min(TextBytes.Length, other.TextBytes.Length) - 1
                If TextBytes(i) <> other.TextBytes(i) Then Return CInt(TextBytes(i)) - CInt(other.TextBytes(i))
            Next
            Return TextBytes.Length - other.TextBytes.Length
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, BEncodedString)
            Return other IsNot Nothing AndAlso TextBytes.SequenceEqual(other.TextBytes)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return TextBytes.Aggregate(17, Function(h, b) h * 31 + b)
        End Function

        Public Overrides Function ToString() As String
            Return Text
        End Function

    End Class

    ''' <summary>
    ''' Number is read-only and there is no conversion from Long, unlike MonoTorrent, whose Number
    ''' can be set and which converts implicitly from Long.
    ''' </summary>
    Public Class BEncodedNumber
        Inherits BEncodedValue

        Public ReadOnly Property Number As Long

        Public Sub New(number As Long)
            Me.Number = number
        End Sub

        Public Overrides Sub Encode(stream As Stream)
            WriteAscii(stream, "i" & Number.ToString(CultureInfo.InvariantCulture) & "e")
        End Sub

        Public Overrides Function ToString() As String
            Return Number.ToString(CultureInfo.InvariantCulture)
        End Function

    End Class

    ''' <summary>
    ''' Only Add, Count, the indexer and enumeration exist here, whereas MonoTorrent's BEncodedList
    ''' implements IList(Of BEncodedValue).
    ''' </summary>
    Public Class BEncodedList
        Inherits BEncodedValue
        Implements IEnumerable(Of BEncodedValue)

        Private ReadOnly _items As New List(Of BEncodedValue)

        Public Sub Add(value As BEncodedValue)
            _items.Add(value)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As BEncodedValue
            Get
                Return _items(index)
            End Get
        End Property

        Public Overrides Sub Encode(stream As Stream)
            stream.WriteByte(AscW("l"c))
            For Each value In _items
                value.Encode(stream)
            Next
            stream.WriteByte(AscW("e"c))
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of BEncodedValue) Implements IEnumerable(Of BEncodedValue).GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

    ''' <summary>
    ''' Keys are kept sorted by their bytes, so encoding is canonical and a decoded info
    ''' dictionary encodes back to the bytes it was read from.
    ''' </summary>
    Public Class BEncodedDictionary
        Inherits BEncodedValue
        Implements IEnumerable(Of KeyValuePair(Of BEncodedString, BEncodedValue))

        ''' <summary>
        ''' Only the indexer, ContainsKey and enumeration are offered, whereas MonoTorrent's
        ''' BEncodedDictionary implements IDictionary(Of BEncodedString, BEncodedValue).
        ''' </summary>
        Private ReadOnly _items As New SortedDictionary(Of BEncodedString, BEncodedValue)

        Default Public Property Item(key As BEncodedString) As BEncodedValue
            Get
                Return _items(key)
            End Get
            Set(value As BEncodedValue)
                _items(key) = value
            End Set
        End Property

        Public Function ContainsKey(key As BEncodedString) As Boolean
            Return _items.ContainsKey(key)
        End Function

        Public Overrides Sub Encode(stream As Stream)
            stream.WriteByte(AscW("d"c))
            For Each pair In _items
                pair.Key.Encode(stream)
                pair.Value.Encode(stream)
            Next
            stream.WriteByte(AscW("e"c))
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of BEncodedString, BEncodedValue)) Implements IEnumerable(Of KeyValuePair(Of BEncodedString, BEncodedValue)).GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

End Namespace
