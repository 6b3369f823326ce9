Namespace Interfaces
    ''' <summary>
    ''' Carries the message of an operation error for display.
    ''' </summary>
    <Serializable()> _
    Public Class OperationErrorEventArgs
        Inherits EventArgs

        Public Sub New(message As String)
            _message = message
        End Sub

        Public ReadOnly Property Message() As String
            Get
                Return _message
            End Get
        End Property

        Private _message As String
    End Class
End Namespace
