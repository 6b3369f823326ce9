' Receives progress values and exceptions through one-way remoting calls, so the sender does not
' wait for a reply.
Imports System.Runtime.Remoting.Messaging

Public Interface IProgressReportSink
    <OneWay()>
    Sub ReportProgress(progress As Double)

    <OneWay()>
    Sub ReportError(ex As Exception)

    ''' <summary>
    ''' Raised by ReportError.
    ''' </summary>
    Event [Error] As EventHandler(Of UnhandledExceptionEventArgs)

End Interface
