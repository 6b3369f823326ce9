''' <summary>
''' Event data that carries the index of a received block. The index is fixed when the object is
''' constructed and can only be read afterwards.
''' </summary>
<Serializable()>
Public Class BlockReceivedEventArgs
    Inherits EventArgs

    Private _blockIndex As Integer

    Public ReadOnly Property BlockIndex() As Integer
        Get
            Return _blockIndex
        End Get
    End Property

    Public Sub New(ByVal blockIndex As Integer)
        _blockIndex = blockIndex
    End Sub

End Class
