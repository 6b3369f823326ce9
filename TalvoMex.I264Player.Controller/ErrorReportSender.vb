Imports System.IO
Imports System.Threading
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Diagnostics
Imports TalvoMex.I264Server.ClientInterfaces

''' <summary>
''' Sends the error reports waiting in the profile to the content server, then deletes them. Reports
''' stay when a send fails, and go with the next server contact.
''' </summary>
Public NotInheritable Class ErrorReportSender
    Inherits LoggableClass

    Private Shared ReadOnly _instance As New ErrorReportSender()
    Private ReadOnly _syncRoot As New Object()

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Instance As ErrorReportSender
        Get
            Return _instance
        End Get
    End Property

    ''' <summary>
    ''' Returns at once; the reports are sent on a pool thread, one send at a time.
    ''' </summary>
    Public Sub AsyncSendErrorReports(clientService As IClientServices)
        ThreadPool.QueueUserWorkItem(Sub() SendErrorReports(clientService))
    End Sub

    Private Sub SendErrorReports(clientService As IClientServices)
        SyncLock _syncRoot
            Try
                Dim reports = ErrorReportManager.Instance.GetExistingReportFileNames()
                If reports.Count = 0 Then Return

                For Each report In reports
                    clientService.SubmitErrorReport(Path.GetFileName(report), File.ReadAllBytes(report))
                Next
                ErrorReportManager.Instance.DeleteAllReports()
                Log.InfoFormat("{0} error reports sent", reports.Count)
            Catch ex As Exception
                Log.Warn("Unable to send error reports: ", ex)
            End Try
        End SyncLock
    End Sub
End Class
