' Host contract that takes one error message string to report.
Namespace Host

    Public Interface IErrorReporter
        Sub ReportError(ByVal message As String)

    End Interface

End Namespace
