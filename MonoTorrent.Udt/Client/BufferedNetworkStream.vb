Imports System.IO

Namespace Client
    ''' <summary>
    ''' Buffers the reads and writes of a connection (IO.BufferedStream, which can't be derived
    ''' from); Flush sends what is buffered.
    ''' </summary>
    Public Class BufferedNetworkStream
        Inherits Stream

        ''' <summary>
        ''' BufferedStream owns the wrapped stream, so disposing it flushes pending writes and then
        ''' closes that stream.
        ''' </summary>
        Private ReadOnly _stream As BufferedStream

        ''' <summary>
        ''' bufferSize must be positive, or the BufferedStream constructor throws
        ''' ArgumentOutOfRangeException.
        ''' </summary>
        Public Sub New(stream As Stream, bufferSize As Integer)
            _stream = New BufferedStream(stream, bufferSize)
        End Sub

        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            ' Served from the buffer, which is refilled from the wrapped stream in chunks of up to
            ' bufferSize bytes.
            Return _stream.Read(buffer, offset, count)
        End Function

        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            ' Bytes wait in the buffer until it fills or Flush is called, so a message that
            ' doesn't fill it goes out only after Flush.
            _stream.Write(buffer, offset, count)
        End Sub

        Public Overrides Sub Flush()
            _stream.Flush()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Only on explicit disposal; from a finalizer the inner stream may already be
            ' finalized, so it is left alone.
            If disposing Then _stream.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Length, Position, Seek and SetLength throw NotSupportedException, matching CanSeek
        ''' False.
        ''' </summary>
        Public Overrides ReadOnly Property CanRead As Boolean = True
        Public Overrides ReadOnly Property CanSeek As Boolean = False
        Public Overrides ReadOnly Property CanWrite As Boolean = True

        Public Overrides ReadOnly Property Length As Long
            Get
                Throw New NotSupportedException()
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Throw New NotSupportedException()
            End Get
            Set(value As Long)
                Throw New NotSupportedException()
            End Set
        End Property

        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Throw New NotSupportedException()
        End Function

        Public Overrides Sub SetLength(value As Long)
            Throw New NotSupportedException()
        End Sub
    End Class
End Namespace
