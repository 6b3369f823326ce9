Namespace Interop

    ''' <summary>
    ''' The exception normally used to notice that a C# exception instance
    ''' have been marshaled to a Silverlight cover of it, and which will be be
    ''' marshaled back to C# if it is sent to the C# side.
    ''' </summary>
    ''' <remarks>
    ''' Instances of this class is regarded as marshalable as well.
    ''' </remarks>
    Public Class WrappedException : Inherits Exception

        ''' <summary>
        ''' Creates an instance.
        ''' </summary>
        Public Sub New()
            ' The parameterless and message-only constructors serve code that raises the wrapper
            ' directly. The marshalling code below builds instances only through the
            ' message-and-inner overload.
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Creates an instance with specified error message.
        ''' </summary>
        ''' <param name="message">The error message of this exception.</param>
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        ''' <summary>
        ''' Creates an insatance with inner exception.
        ''' </summary>
        ''' <param name="message">The error message of this exception.</param>
        ''' <param name="innerException">The inner exception of this exception.</param>
        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            ' ExceptionWrapper.ToException falls back to this overload when the recorded exception
            ' type cannot be recreated, and passes the already rebuilt inner exception chain.
            MyBase.New(message, innerException)
        End Sub

    End Class

End Namespace
