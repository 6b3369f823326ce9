' Stand-in for MiscUtil's VcdiffDecoder (MiscUtil is not served by any package registry): a small
' decoder of VCDIFF deltas (RFC 3284) with the default code table. Secondary compression and
' application-defined code tables are not supported; an Adler-32 window checksum (as xdelta3
' writes it) and an application header are skipped.

''' <summary>Decodes VCDIFF (RFC 3284) deltas.</summary>
Public NotInheritable Class VcdiffDecoder

    Private Const NOOP As Byte = 0, ADD As Byte = 1, RUN As Byte = 2, COPY As Byte = 3
    Private Const NEAR_SIZE As Integer = 4, SAME_SIZE As Integer = 3

    ' The default code table (RFC 3284 section 5.6): per code, two (type, size, mode) instructions.
    Private Shared ReadOnly Table As Byte(,) = BuildDefaultTable()

    Private ReadOnly _original As Stream, _delta As Stream, _output As Stream
    Private ReadOnly _near(NEAR_SIZE - 1) As Integer
    Private ReadOnly _same(SAME_SIZE * 256 - 1) As Integer
    Private _nextNear As Integer

    Private Sub New(original As Stream, delta As Stream, output As Stream)
        _original = original
        _delta = delta
        _output = output
    End Sub

    ''' <summary>Writes to <paramref name="output"/> what <paramref name="delta"/> makes of <paramref name="original"/>.</summary>
    ''' <param name="original">The source file; must be seekable.</param>
    ''' <param name="delta">The VCDIFF delta.</param>
    ''' <param name="output">The target; must be readable and seekable where a window copies from earlier target data.</param>
    Public Shared Sub Decode(original As Stream, delta As Stream, output As Stream)
        Dim decoder As New VcdiffDecoder(original, delta, output)
        decoder.ReadHeader()
        While decoder.DecodeWindow()
        End While
    End Sub

    Private Shared Function BuildDefaultTable() As Byte(,)
        Dim t(255, 5) As Byte
        Dim i As Integer = 0
        Dim put = Sub(type1 As Integer, size1 As Integer, mode1 As Integer, type2 As Integer, size2 As Integer, mode2 As Integer)
                      t(i, 0) = CByte(type1) : t(i, 1) = CByte(size1) : t(i, 2) = CByte(mode1)
                      t(i, 3) = CByte(type2) : t(i, 4) = CByte(size2) : t(i, 5) = CByte(mode2)
                      i += 1
                  End Sub
        put(RUN, 0, 0, NOOP, 0, 0)
        For size As Integer = 0 To 17
            put(ADD, size, 0, NOOP, 0, 0)
        Next
        For mode As Integer = 0 To 8
            put(COPY, 0, mode, NOOP, 0, 0)
            For size As Integer = 4 To 18
                put(COPY, size, mode, NOOP, 0, 0)
            Next
        Next
        For mode As Integer = 0 To 8
            For addSize As Integer = 1 To 4
                For copySize As Integer = 4 To If(mode < 6, 6, 4)
                    put(ADD, addSize, 0, COPY, copySize, mode)
                Next
            Next
        Next
        For mode As Integer = 0 To 8
            put(COPY, 4, mode, ADD, 1, 0)
        Next
        Return t
    End Function

    Private Function ReadByteOrThrow(s As Stream) As Byte
        Dim b As Integer = s.ReadByte()
        If b < 0 Then Throw New EndOfStreamException("The delta ends too early.")
        Return CByte(b)
    End Function

    ' A VCDIFF integer: base 128, most significant digit first, the high bit set on all but the last.
    Private Function ReadInteger(s As Stream) As Integer
        Dim value As Long = 0
        Do
            Dim b As Byte = ReadByteOrThrow(s)
            value = (value << 7) Or (b And &H7FL)
            If value > Integer.MaxValue Then Throw New InvalidDataException("VCDIFF integer too large.")
            If (b And &H80) = 0 Then Return CInt(value)
        Loop
    End Function

    Private Function ReadBytes(s As Stream, count As Integer) As Byte()
        Dim result(count - 1) As Byte
        Dim read As Integer = 0
        While read < count
            Dim n As Integer = s.Read(result, read, count - read)
            If n <= 0 Then Throw New EndOfStreamException("The delta ends too early.")
            read += n
        End While
        Return result
    End Function

    Private Sub ReadHeader()
        Dim magic As Byte() = ReadBytes(_delta, 4)
        ' A bad delta raises InvalidDataException, EndOfStreamException or NotSupportedException
        ' in this stub, where MiscUtil's decoder reports format errors with its own
        ' VcdiffFormatException.
        If magic(0) <> &HD6 OrElse magic(1) <> &HC3 OrElse magic(2) <> &HC4 OrElse magic(3) <> 0 Then
            Throw New InvalidDataException("Not a VCDIFF delta.")
        End If
        Dim indicator As Byte = ReadByteOrThrow(_delta)
        If (indicator And &H3) <> 0 Then
            Throw New NotSupportedException("Secondary compression and custom code tables are not supported.")
        End If
        If (indicator And &H4) <> 0 Then ReadBytes(_delta, ReadInteger(_delta)) ' application header
    End Sub

    Private Function DecodeWindow() As Boolean
        Dim indicator As Integer = _delta.ReadByte()
        If indicator < 0 Then Return False

        Dim source As Byte() = New Byte() {}
        If (indicator And &H3) <> 0 Then
            Dim length As Integer = ReadInteger(_delta)
            Dim position As Integer = ReadInteger(_delta)
            Dim segmentStream As Stream = If((indicator And &H1) <> 0, _original, _output)
            Dim endOfOutput As Long = _output.Position
            segmentStream.Position = position
            source = ReadBytes(segmentStream, length)
            _output.Position = endOfOutput
        End If

        ReadInteger(_delta) ' length of the delta encoding
        Dim target(ReadInteger(_delta) - 1) As Byte
        If ReadByteOrThrow(_delta) <> 0 Then Throw New NotSupportedException("Secondary compression is not supported.")
        Dim dataLength As Integer = ReadInteger(_delta)
        Dim instructionsLength As Integer = ReadInteger(_delta)
        Dim addressesLength As Integer = ReadInteger(_delta)
        If (indicator And &H4) <> 0 Then ReadBytes(_delta, 4) ' Adler-32 of the target window
        Dim data As New MemoryStream(ReadBytes(_delta, dataLength))
        Dim instructions As New MemoryStream(ReadBytes(_delta, instructionsLength))
        Dim addresses As New MemoryStream(ReadBytes(_delta, addressesLength))

        Array.Clear(_near, 0, _near.Length)
        Array.Clear(_same, 0, _same.Length)
        _nextNear = 0

        Dim here As Integer = 0
        While instructions.Position < instructions.Length
            Dim code As Integer = ReadByteOrThrow(instructions)
            For half As Integer = 0 To 3 Step 3
                Dim type As Byte = Table(code, half)
                If type = NOOP Then Continue For
                Dim size As Integer = Table(code, half + 1)
                If size = 0 Then size = ReadInteger(instructions)
                If here + size > target.Length Then Throw New InvalidDataException("Instruction past the target window.")
                Select Case type
                    Case ADD
                        If data.Read(target, here, size) <> size Then Throw New EndOfStreamException("The data section ends too early.")
                    Case RUN
                        Dim value As Byte = ReadByteOrThrow(data)
                        For k As Integer = here To here + size - 1
                            target(k) = value
                        Next
                    Case COPY
                        Dim address As Integer = DecodeAddress(addresses, source.Length + here, Table(code, half + 2))
                        For k As Integer = 0 To size - 1
                            Dim a As Integer = address + k
                            target(here + k) = If(a < source.Length, source(a), target(a - source.Length))
                        Next
                End Select
                here += size
            Next
        End While
        If here <> target.Length Then Throw New InvalidDataException("The window's instructions don't fill its target.")

        _output.Write(target, 0, target.Length)
        Return True
    End Function

    Private Function DecodeAddress(addresses As Stream, here As Integer, mode As Integer) As Integer
        Dim address As Integer
        If mode = 0 Then
            address = ReadInteger(addresses)
        ElseIf mode = 1 Then
            address = here - ReadInteger(addresses)
        ElseIf mode < 2 + NEAR_SIZE Then
            address = _near(mode - 2) + ReadInteger(addresses)
        Else
            address = _same((mode - 2 - NEAR_SIZE) * 256 + ReadByteOrThrow(addresses))
        End If
        If address < 0 OrElse address >= here Then Throw New InvalidDataException("Copy address out of range.")

        _near(_nextNear) = address
        _nextNear = (_nextNear + 1) Mod NEAR_SIZE
        _same(address Mod _same.Length) = address
        Return address
    End Function

End Class
