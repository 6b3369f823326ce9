Imports System.IO

Namespace Client
    ''' <summary>
    ''' Reads one bencoded value from a connection that stays open: disposing the adapter leaves the
    ''' underlying stream open for the next reply.
    ''' </summary>
    Public Class BEncodingCompatibleStreamAdapter
        Inherits Stream

        ''' <summary>
        ''' The wrapped stream is never disposed here: there is no Dispose override, and the base
        ''' Stream's disposal leaves it alone, so whoever passed it in must close it.
        ''' </summary>
        Private ReadOnly _stream As Stream

        Public Sub New(stream As Stream)
            _stream = stream
        End Sub

        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            ' Hands back what the wrapped stream returns, which may be fewer than count bytes, or
            ' 0 at its end; nothing is buffered here.
            Return _stream.Read(buffer, offset, count)
        End Function

        ''' <summary>
        ''' CanSeek and CanWrite are False, so readers must not call Length, Position, Seek,
        ''' SetLength or Write, which all throw NotSupportedException.
        ''' </summary>
        Public Overrides ReadOnly Property CanRead As Boolean = True
        Public Overrides ReadOnly Property CanSeek As Boolean = False
        Public Overrides ReadOnly Property CanWrite As Boolean = False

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

        ''' <summary>
        ''' Nothing is ever written, so there is nothing to send.
        ''' </summary>
        Public Overrides Sub Flush()
        End Sub

        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Throw New NotSupportedException()
        End Function

        Public Overrides Sub SetLength(value As Long)
            Throw New NotSupportedException()
        End Sub

        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            Throw New NotSupportedException()
        End Sub
    End Class
End Namespace
