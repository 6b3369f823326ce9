''' <summary>
''' Carries an exception as event data; the constructor rejects Nothing, so Exception is always set,
''' and only a read-only property exposes it, so it cannot be replaced later.
''' </summary>
Friend Class ErrorEventArgs
    Inherits EventArgs

#Region "Private Fields"

    Private _exception As Exception

#End Region

#Region "Public Constructors"

    Public Sub New(ByVal exception As Exception)
        If exception Is Nothing Then
            Throw New ArgumentNullException("exception", "exception is nothing.")
        End If

        Me._exception = exception
    End Sub

#End Region

#Region "Public Properties"

    Public ReadOnly Property Exception() As Exception
        Get
            Return Me._exception
        End Get
    End Property

#End Region

End Class
