''' <summary>
''' Carries the path of a file whose write ran out of disk space; a handler sets Handled to True so
''' the writer retries instead of throwing.
''' </summary>
<Serializable()> _
Friend Class DiskFullEventArgs
    Inherits EventArgs

    Private _handled As Boolean
    Public Property Handled() As Boolean
        Get
            Return _handled
        End Get
        Set(ByVal value As Boolean)
            _handled = value
        End Set
    End Property

    Private _path As String
    Public ReadOnly Property Path() As String
        Get
            Return _path
        End Get
    End Property

    Public Sub New(ByVal path As String)
        _path = path
    End Sub
End Class
