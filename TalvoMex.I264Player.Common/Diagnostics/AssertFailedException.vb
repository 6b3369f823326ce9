Imports System.Runtime.Serialization

Namespace Diagnostics
    '''<summary>
    ''' Represents a failure raised by <see cref="BugCheck.Assert(System.Boolean,System.String)"/>.
    ''' </summary>
    <Serializable()>
    Public Class AssertFailedException : Inherits Exception
        '''<summary>
        ''' Initializes a new instance of the <see cref="AssertFailedException"/> class.
        '''</summary>
        Public Sub New()
        End Sub

        '''<summary>
        ''' Initializes a new instance of the <see cref="AssertFailedException"/> class with a specified error message.
        '''</summary>
        ''' <param name = "message">A <see cref = "T:System.String" /> object containing a message for the exception.</param>
        Public Sub New(ByVal message As String)
            ' BugCheck.Assert uses this overload, passing a message that already contains the
            ' failed check's text and the stack trace.
            MyBase.New(message)
        End Sub

        '''<summary>
        ''' Initializes a new instance of the <see cref="AssertFailedException"/> class with a specified error message and a reference to the inner exception that is the cause of this exception. 
        '''</summary>
        ''' <param name = "message">A <see cref = "T:System.String" /> object containing a message for the exception.</param>
        ''' <param name = "innerException">The exception that is the cause of the current exception. If innerException is not a <Nothing /> reference, the current exception is thrown in a catch block that handles the inner exception.</param>
        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            ' The inner exception is kept in InnerException and shown by ToString, which crash
            ' reports write out in full.
            MyBase.New(message, innerException)
        End Sub

        '''<summary>Initializes a new instance of the <see cref="AssertFailedException"/> class with serialized data.</summary>
        ''' <param name = "Info">A <see cref = "T:System.Runtime.Serialization.SerializationInfo" /> object containing the information required to serialize the <see cref = "T:System.Exception" />.</param>
        ''' <param name = "Context">A <see cref = "T:System.Runtime.Serialization.StreamingContext" /> structure containing the source and destination of the serialized stream associated with the <see cref = "T:System.Exception" /></param>
        ''' <exception cref = "T:System.ArgumentNullException">The info parameter is null. </exception>
        ''' <exception cref = "T:System.Runtime.Serialization.SerializationException">The class name is null or <see cref = "P:System.Exception.HResult" /> is zero (0). </exception>
        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            ' Required so this serializable exception can be rebuilt when deserialized, for
            ' example when it crosses an application domain boundary.
            MyBase.New(info, context)
        End Sub
    End Class
End Namespace
