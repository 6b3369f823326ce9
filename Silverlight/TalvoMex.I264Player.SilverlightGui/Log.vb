' Static logging facade that forwards every call to the host's default log, obtained once from the
' interop service manager when the class is first used. Each level has a plain method and a Format
' variant. The Format variant builds the text with String.Format and then calls the plain method.
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host

Public NotInheritable Class Log
    Shared Sub New()
        ' In the designer no service lookup is done, so _log is left Nothing.
        If Utils.IsDesignMode Then
            Return
        End If
        _log = Interop.ServiceManager.GetService(Of ILogManager)().DefaultLog
    End Sub

    Private Shared ReadOnly _log As ILogSimple

    Public Shared Sub Fatal(ByVal message As String)
        _log.Fatal(message)
    End Sub

    ''' <summary>
    ''' Placeholders follow String.Format rules, so "{0} of {1}" with args 3 and 5 logs "3 of 5".
    ''' </summary>
    Public Shared Sub FatalFormat(ByVal messageFormat As String, ByVal ParamArray args() As Object)
        Fatal(String.Format(messageFormat, args))
    End Sub

    Public Shared Sub [Error](ByVal message As String)
        _log.Error(message)
    End Sub

    Public Shared Sub ErrorFormat(ByVal messageFormat As String, ByVal ParamArray args() As Object)
        [Error](String.Format(messageFormat, args))
    End Sub

    Public Shared Sub Warn(ByVal message As String)
        _log.Warn(message)
    End Sub

    Public Shared Sub WarnFormat(ByVal messageFormat As String, ByVal ParamArray args() As Object)
        Warn(String.Format(messageFormat, args))
    End Sub

    Public Shared Sub Info(ByVal message As String)
        _log.Info(message)
    End Sub

    Public Shared Sub InfoFormat(ByVal messageFormat As String, ByVal ParamArray args() As Object)
        Info(String.Format(messageFormat, args))
    End Sub

    Public Shared Sub Debug(ByVal message As String)
        _log.Debug(message)
    End Sub

    Public Shared Sub DebugFormat(ByVal messageFormat As String, ByVal ParamArray args() As Object)
        Debug(String.Format(messageFormat, args))
    End Sub
End Class
