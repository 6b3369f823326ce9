' Exception type with no data of its own, offering the usual constructors for a message and an
' inner exception.
Imports System.Runtime.Serialization

<Serializable()> _
Public Class VersionOutdatedException
    Inherits Exception

    Public Sub New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    ''' <summary>
    ''' Lets the serialization runtime rebuild the exception from SerializationInfo, as Serializable
    ''' exceptions require.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class
