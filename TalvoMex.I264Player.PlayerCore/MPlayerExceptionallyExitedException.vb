' Exception for an MPlayer process that ended abnormally, carrying its exit code; -1 means the
' code is unknown.
Imports System.Runtime.Serialization

<Serializable> _
Public Class MPlayerExceptionallyExitedException
    Inherits System.Exception
    Private _exitCode As Integer

    Sub New()
        Me.New(-1)
    End Sub

    Sub New(ByVal exitCode As Integer)
        ' The message is built before _exitCode is set: exit code 3 gives "...exit code: 3", and
        ' -1 gives "...exit code: Unknown".
        Me.New(String.Format("MPlayer exceptionally exited, exit code: {0}", If(exitCode = -1, "Unknown", exitCode.ToString())))
        _exitCode = exitCode
    End Sub

    ''' <summary>
    ''' This constructor leaves _exitCode at 0.
    ''' </summary>
    Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public ReadOnly Property ExitCode() As Integer
        Get
            Return _exitCode
        End Get
    End Property
End Class
