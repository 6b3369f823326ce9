' Signals that a request was answered with an error status and will not be served, with the
' standard exception constructors including the serialization one.
Imports System.Runtime.Serialization

<Serializable()> _
Class UnservableRequestException
    Inherits Exception

    Public Sub New()
        Me.New("The request is unserviceable.")
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)

    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class
