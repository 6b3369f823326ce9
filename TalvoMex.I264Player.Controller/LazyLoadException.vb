''' <summary>
''' Wraps the error of a play list item whose data is loaded on first use; InnerException is
''' the error that decides the message.
''' </summary>
<Serializable()> _
Public Class LazyLoadException
    Inherits Exception

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class
