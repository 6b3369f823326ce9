Imports System.Runtime.InteropServices.Automation

Imports CT.Application.Common

Namespace Host

    ''' <summary>
    ''' A log that takes plain messages, one method per level.
    ''' </summary>
    Public Interface ILogSimple
        Sub Debug(ByVal message As String)
        Sub Info(ByVal message As String)
        Sub Warn(ByVal message As String)
        Sub [Error](ByVal message As String)
        Sub Fatal(ByVal message As String)
    End Interface

    ''' <summary>
    ''' DefaultLog is the only log reachable through this contract.
    ''' </summary>
    Public Interface ILogManager
        ReadOnly Property DefaultLog() As ILogSimple

    End Interface
End Namespace
