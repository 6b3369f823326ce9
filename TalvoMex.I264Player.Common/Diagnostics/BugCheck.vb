Namespace Diagnostics
    '''<summary>
    ''' Serves as the logic to verify conditions at runtime.
    '''</summary>
    Public NotInheritable Class BugCheck
        '''<summary>
        ''' Causes program failure.
        '''</summary>
        ''' <param name="state">The exception being thrown.</param>
        Private Shared Sub AssertFailed(ByVal state As Object)
            ' Only an AssertFailedException is expected. Any other state is reported as a
            ' non-fatal bug and dropped.
            If Not AssertNonFatal(TypeOf state Is AssertFailedException, "An invalid parameter is passed to AssertFailed") Then
                Return
            End If

            ' No handler exists on the pool thread, so this exception is unhandled there and ends
            ' the process.
            Throw DirectCast(state, Exception)
        End Sub

        '''<summary>
        ''' Ensures the specified condition is true during runtime.
        ''' Failing to accomplish this will cause the program to fail.
        '''</summary>
        ''' <param name = "condition">The condition to evaluate.</param>
        ''' <param name = "message">The error message for this condition check.</param>
        Public Shared Sub Assert(ByVal condition As Boolean, ByVal message As String)
            If condition Then
                Return
            End If

            ' Throw the exception on the thread pool to avoid Nt reporting;
            ' In that way the exception is by default handled and user will not
            ' be spotted fatal errors.
            Threading.ThreadPool.QueueUserWorkItem(AddressOf AssertFailed, _
                                                   New AssertFailedException(String.Format("Assert failed: {0}{1}Stack trace: {2}",
                                                                                           message,
                                                                                           Environment.NewLine, Environment.StackTrace)))
            ' The calling thread blocks forever, so a failed Assert never returns and code after
            ' it never runs. On the UI thread, the window stops responding until the process ends.
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Sub

        '''<summary>
        ''' Ensures the specified condition is true during runtime.
        ''' If the condition is false, a non-fatal exception will be reported, which may or may not crash the app.
        '''</summary>
        ''' <param name="condition">The condition to evaluate.</param>
        ''' <param name="message">The error message for this condition check.</param>
        ''' <returns>True if the condition is met; otherwise false.</returns>
        Public Shared Function AssertNonFatal(ByVal condition As Boolean, ByVal message As String) As Boolean
            If Not condition Then
                ' Every failed call writes a new report, with no limit on how often.
                ErrorReportManager.Instance.GenerateReport("Bug", message)
            End If

            Return condition
        End Function

        Private Sub New()
            ' no instance of this class
        End Sub
    End Class
End Namespace
