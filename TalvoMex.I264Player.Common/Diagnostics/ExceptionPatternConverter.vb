Imports System.IO
Imports log4net.Layout.Pattern
Imports log4net.Core

Namespace Diagnostics
    '''<summary>
    ''' Serves as the log4net pattern converter for exceptions.
    '''</summary>
    Public NotInheritable Class ExceptionPatternConverter : Inherits PatternLayoutConverter
        '''<summary>
        ''' Initializes a new instance of the <see cref="ExceptionPatternConverter"/> class.
        '''</summary>
        Public Sub New()
            ' False tells log4net this layout renders the exception itself, so appenders do not
            ' append it a second time.
            Me.IgnoresException = False
        End Sub

        Protected Overrides Sub Convert(ByVal writer As TextWriter, ByVal loggingEvent As LoggingEvent)
            Dim exceptionString = loggingEvent.GetExceptionString()
            ' A missing or empty exception string writes nothing, not even the line break.
            If exceptionString IsNot Nothing AndAlso exceptionString.Length > 0 Then
                ' Render exception
                writer.WriteLine()
                writer.Write(exceptionString)
            End If
        End Sub
    End Class
End Namespace
