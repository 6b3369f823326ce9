Imports log4net
Imports log4net.Appender
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Text
Imports System.Reflection
Imports TalvoMex.I264Player.Common.Configuration

Namespace Diagnostics
    '''<summary>
    ''' When a report is generated, the following actions are performed:
    ''' 1. Flush all buffered loggers.
    ''' 2. Take a snapshot of all log files.
    ''' 3. Compress the snapshot, store it in the "errorReports" folder. 
    ''' Moreover, app can also automatically generate crash reports when crashes.
    '''</summary>
    Public Class ErrorReportManager : Inherits LoggableClass
        ''' <summary>
        ''' Serves as the prefix for error report file names.
        ''' </summary>
        Private Const ERROR_REPORT_PREFIX As String = "errorReport_"

        '''<summary>
        ''' Serves the singleton instance.
        '''</summary>
        Private Shared ReadOnly _instance As New ErrorReportManager

        '''<summary>
        ''' Serves the path to error reports.
        '''</summary>
        Private Shared ReadOnly _errorReportPath As String = Path.Combine(Configuration.ConfigurationManager.ProfileDirectory, "errorReports")

        '''<summary>
        ''' Gets the singleton instance.
        '''</summary>
        Public Shared ReadOnly Property Instance() As ErrorReportManager
            Get
                ' The instance is built during type initialization, so the first use of this class
                ' also subscribes it to unhandled exceptions.
                Return _instance
            End Get
        End Property

        '''<summary>
        ''' Initializes a new instance of the <see cref="ErrorReportManager"/> class.
        '''</summary>
        Private Sub New()
            ' The subscription happens once, here. Touching Instance or calling
            ' EnsureInitialization is what turns on crash reports.
            AddHandler UnhandledExceptionHandler.UnhandledException, AddressOf OnUnhandledException
        End Sub

        '''<summary>
        ''' Ensures the initialization.
        '''</summary>
        Public Sub EnsureInitialization()
            ' this function is merely for initializing this instance. We assume the constructor is trivial by design.
        End Sub

        '''<summary>
        ''' Generates a crash report.
        '''</summary>
        ''' <param name="exception">The exception that causes the crash.</param>
        Public Overloads Sub GenerateReport(ByVal exception As Exception)
            GenerateReport("Crash", exception)
        End Sub

        '''<summary>
        ''' Generates a bug report.
        '''</summary>
        ''' <param name="description">The description of the bug, if any. This could be null or empty string.</param>
        Public Overloads Sub GenerateReport(ByVal reportType As String, ByVal description As String)
            ' OrderedDictionary keeps insertion order, so Description is written before Stack
            ' trace.
            Dim additionalInfo As New Collections.Specialized.OrderedDictionary
            If Not String.IsNullOrEmpty(description) Then
                additionalInfo.Add("Description", description)
            End If
            ' The captured trace includes the GenerateReport frames themselves.
            additionalInfo.Add("Stack trace", Environment.StackTrace)
            GenerateReport(reportType, additionalInfo)
        End Sub

        '''<summary>
        ''' Generates a report.
        '''</summary>
        ''' <param name="reportType">The type of the report.</param>
        ''' <param name="exception">The exception that leads to the report.</param>
        Public Overloads Sub GenerateReport(ByVal reportType As String, ByVal exception As Exception)
            Dim additionalInfo As New Dictionary(Of String, String)
            ' A Nothing exception throws here before any report is written.
            additionalInfo.Add("Exception", exception.ToString())
            GenerateReport(reportType, additionalInfo)
        End Sub

        '''<summary>
        ''' Generates a feedback report.
        '''</summary>
        Public Overloads Sub GenerateReport(ByVal reportType As String)
            GenerateReport(reportType, String.Empty)
        End Sub

        '''<summary>
        ''' Generates a report.
        '''</summary>
        ''' <param name="reportType">The type of the report.</param>
        ''' <param name="additionalInformation">Any addition information to be serialized for the report. This could be null.</param>
        Public Overloads Sub GenerateReport(ByVal reportType As String, ByVal additionalInformation As System.Collections.IDictionary)
            Log.InfoFormat("Generating report, type: {0}", reportType)
            For Each appender As IAppender In LogManager.GetRepository().GetAppenders()
                Dim buffering = TryCast(appender, BufferingAppenderSkeleton)
                If buffering Is Nothing Then
                    Continue For
                End If
                ' Buffered events must reach the log files before they are copied below, or the
                ' latest entries would be missing.
                buffering.Flush()
            Next appender

            ' take a snapshot of the log
            If Not Directory.Exists(_errorReportPath) Then
                Directory.CreateDirectory(_errorReportPath)
            End If
            ' Names use local time at one-second resolution, and File.Create overwrites, so a
            ' second report in the same second replaces the first.
            Using snapshot = New ZipOutputStream(File.Create(Path.Combine(_errorReportPath, String.Format("{0}{1:yyyyMMdd-HHmmss}.zip", ERROR_REPORT_PREFIX, DateTime.Now))))
                snapshot.SetLevel(9)
                ' 1MB buffer for fetching data from log files.
                Const buffer_Size As Integer = 1024 * 1024
                ' 1024 * 1024 = 1,048,576 bytes, the most taken from each log file.
                Dim buffer = New Byte(0 To buffer_Size - 1) {}
                ' grab the logs
                For Each logFile In Directory.GetFiles(LoggingUtils.LogPath, LoggingUtils.LogFilePattern)
                    Try
                        ' FileShare.ReadWrite lets the logs be opened while appenders still hold
                        ' them for writing.
                        Using logStream = File.Open(logFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                            snapshot.PutNextEntry(New ZipEntry(Path.GetFileName(logFile)))
                            If logStream.Length > buffer.Length Then
                                ' Only the tail is kept. For example, a 3 MiB log is read from
                                ' offset 2 MiB, giving its last 1 MiB. A single Read may return
                                ' fewer bytes, and only those are written.
                                logStream.Position = logStream.Length - buffer.Length
                            End If
                            snapshot.Write(buffer, 0, logStream.Read(buffer, 0, buffer.Length))
                        End Using
                    Catch ex As Exception
                        ' if something is wrong while taking a snapshot, we can just ignore it.
                    End Try
                Next logFile

                ' serialize other information
                snapshot.PutNextEntry(New ZipEntry("information.txt"))
                ' UTF8Encoding(True) writes a byte order mark. Disposing this writer also closes
                ' the zip stream.
                Using stream = New StreamWriter(snapshot, New UTF8Encoding(True))
                    stream.WriteLine("Main assembly: {0}", Assembly.GetEntryAssembly().FullName)
                    stream.WriteLine("OS version: {0}", Environment.OSVersion)
                    stream.WriteLine("IsRunningOnMono: {0}", Utils.IsRunningOnMono)
                    stream.WriteLine()
                    stream.WriteLine("Report type: {0}", reportType)
                    If additionalInformation IsNot Nothing Then
                        For Each key In additionalInformation.Keys
                            stream.WriteLine("{0}: {1}", key, additionalInformation(key))
                        Next key
                    End If

                    ' Flushing first puts all the text into the entry before Finish writes the zip
                    ' directory.
                    stream.Flush()
                    snapshot.Finish()
                End Using
                snapshot.Close()
            End Using
        End Sub

        '''<summary>
        ''' Gets existing error report files.
        '''</summary>
        ''' <returns>A <see cref = "T:System.Collections.Generic.IList`1" /> containing the paths to the error report files.</returns>
        Public Function GetExistingReportFileNames() As IList(Of String)
            If Not Directory.Exists(_errorReportPath) Then
                Return New List(Of String)
            End If
            ' The result is a fixed-size array, so callers cannot add to or remove from the list.
            Return Directory.GetFiles(_errorReportPath, ERROR_REPORT_PREFIX & "*.zip")
        End Function

        '''<summary>
        ''' Delete all error reports including the reports directory.
        '''</summary>
        Public Sub DeleteAllReports()
            For Each reportFile In GetExistingReportFileNames()
                Try
                    File.Delete(reportFile)
                Catch ex As Exception
                    ' if we can't delete one, that's fine.
                End Try
            Next reportFile
            Try
                ' The delete is not recursive. If any report could not be removed above, this
                ' fails and the folder stays.
                Directory.Delete(_errorReportPath)
            Catch ex As Exception
                ' if we can't delete the directory, that's fine.
            End Try
        End Sub

        '''<summary>
        ''' Handles unhandled exception.
        '''</summary>
        ''' <param name="sender">The sender.</param>
        ''' <param name="e">The exception event argument.</param>
        Private Sub OnUnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
            ' assuming nothing is disposed or not available at this point
            GenerateReport(e.Exception)
        End Sub
    End Class
End Namespace
