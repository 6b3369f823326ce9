Imports System.Runtime.InteropServices.Automation

Imports CT.Application.Common

Namespace Host

    ''' <summary>
    ''' DefaultLog is the only log reachable through this contract.
    ''' </summary>
    Public Interface ILogManager
        ReadOnly Property DefaultLog() As ILogSimple

    End Interface
End Namespace
