''' <summary>
''' ByteArrayMediaReceiver derives from <see cref="StreamMediaReceiver"/> to provide data from in-memory byte array.
''' </summary>
Public Class ByteArrayMediaReceiver
    Inherits StreamMediaReceiver

#Region "IPlayerComponent Members"

    Public Overrides Sub Initialize(ByVal initData As Object)
        ' Convert initData to byteArray and create a MemoryStream for the base class implementation
        Dim byteArray As Byte() = TryCast(initData, Byte())

        ' If initData is not byte array, throw exception
        If byteArray Is Nothing Then
            Throw New ArgumentException("Invaild initialization data. It must be a byte array.", "initData")
        End If

        ' MemoryStream wraps the array without copying it and is readable and seekable, so the
        ' base check passes. The False argument keeps the stream from writing to the caller's
        ' bytes.
        MyBase.Initialize(New IO.MemoryStream(byteArray, False))
    End Sub

#End Region

End Class
