''' <summary>
''' Event data holding one exception, supplied to the constructor and exposed read-only.
''' </summary>
Friend Class ErrorEventArgs
    Inherits System.EventArgs
    Public ReadOnly Property Exception() As Exception
        Get
            Return _exception
        End Get
    End Property
    Private _exception As Exception

    Public Sub New(ByVal ex As Exception)
        _exception = ex
    End Sub
End Class
