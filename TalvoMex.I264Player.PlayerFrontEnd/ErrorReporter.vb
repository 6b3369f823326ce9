Imports TalvoMex.I264Player.Common.Diagnostics
Imports TalvoMex.I264Player.Silverlight.Hosting
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host
Imports TalvoMex.I264Player.Common

Public Class ErrorReporter
    Inherits DispatchObjectImplementerBase
    Implements IErrorReporter

    ''' <summary>
    ''' Logs the message at fatal level, then passes the same text to ErrorReportManager as the
    ''' report detail under a fixed title; nothing is returned to the caller.
    ''' </summary>
    Public Sub ReportError(ByVal message As String) Implements IErrorReporter.ReportError
        Log.FatalFormat("Silverlight unhandled exception: {0}", message)
        ErrorReportManager.Instance.GenerateReport("Silverlight unhandled exception", message)
    End Sub

End Class
