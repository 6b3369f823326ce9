Imports TalvoMex.I264Player.Silverlight.Hosting
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host
Imports log4net

''' <summary>
''' Adapts a log4net ILog to ILogSimple; each method forwards the message unchanged to the
''' same-level log4net call, so filtering and output follow the log4net configuration.
''' </summary>
Public Class LogWrapper
    Inherits DispatchObjectImplementerBase
    Implements ILogSimple

#Region "Private Fields"

    Private _innerLog As ILog

#End Region

#Region "Public Constructors"

    ''' <summary>
    ''' Rejecting Nothing here means every forwarding method always has a target logger.
    ''' </summary>
    Public Sub New(ByVal innerLog As ILog)
        If innerLog Is Nothing Then
            Throw New ArgumentNullException("innerLog", "innerLog is nothing.")
        End If

        Me._innerLog = innerLog
    End Sub

#End Region

#Region "Public Methods"

    Public Sub Debug(ByVal message As System.String) Implements TalvoMex.I264Player.Silverlight.InteropContracts.Host.ILogSimple.Debug
        Me._innerLog.Debug(message)
    End Sub

    ''' <summary>
    ''' Error is bracketed because it is a Visual Basic keyword; the call still maps to log4net's
    ''' Error level.
    ''' </summary>
    Public Sub [Error](ByVal message As System.String) Implements TalvoMex.I264Player.Silverlight.InteropContracts.Host.ILogSimple.Error
        Me._innerLog.[Error](message)
    End Sub

    Public Sub Fatal(ByVal message As System.String) Implements TalvoMex.I264Player.Silverlight.InteropContracts.Host.ILogSimple.Fatal
        Me._innerLog.Fatal(message)
    End Sub

    Public Sub Info(ByVal message As System.String) Implements TalvoMex.I264Player.Silverlight.InteropContracts.Host.ILogSimple.Info
        Me._innerLog.Info(message)
    End Sub

    Public Sub Warn(ByVal message As System.String) Implements TalvoMex.I264Player.Silverlight.InteropContracts.Host.ILogSimple.Warn
        Me._innerLog.Warn(message)
    End Sub

#End Region

End Class
