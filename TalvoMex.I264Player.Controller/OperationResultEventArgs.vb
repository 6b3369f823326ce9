''' <summary>
''' Tells whether an asynchronous operation succeeded.
''' </summary>
Public Class OperationResultEventArgs
    Inherits EventArgs

    Public Sub New(success As Boolean)
        _success = success
    End Sub

    Public ReadOnly Property Success As Boolean
        Get
            Return _success
        End Get
    End Property

    Private _success As Boolean
End Class
