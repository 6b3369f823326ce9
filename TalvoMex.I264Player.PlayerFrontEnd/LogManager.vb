Imports log4net
Imports TalvoMex.I264Player.Common.Diagnostics
Imports TalvoMex.I264Player.Silverlight.Hosting
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host

Public Class LogManager
    Inherits DispatchObjectImplementerBase
    Implements ILogManager

    Public ReadOnly Property DefaultLog() As ILogSimple Implements ILogManager.DefaultLog
        Get
            ' VB Static local: the wrapper is built on the first read, and the same one is
            ' returned on every later read through this instance.
            Static logWrapper As New LogWrapper(LoggingUtils.GetLog("Silverlight", "STATIC"))
            Return logWrapper
        End Get
    End Property

End Class
