Imports TalvoMex.I264Player.Silverlight.Hosting
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host
Imports System.Reflection
Imports TalvoMex.I264Player.Common.Configuration

Public Class NetworkSettings
    Inherits DispatchObjectImplementerBase
    Implements INetworkSettings

    Private _configType As Type
    Private _downloadSpeedLimitConfigProperty As PropertyInfo

    Public Property DownloadSpeedLimitKBPS() As Integer Implements INetworkSettings.DownloadSpeedLimitKBPS
        Get
            ' The configuration object is fetched anew on each get and set, so the value reflects
            ' the current configuration; CInt converts the boxed reflected value.
            Return CInt(_downloadSpeedLimitConfigProperty.GetValue(ConfigurationManager.GetConfiguration(_configType), Nothing))
        End Get
        Set(value As Integer)
            _downloadSpeedLimitConfigProperty.SetValue(ConfigurationManager.GetConfiguration(_configType), value, Nothing)
        End Set
    End Property

    Public Sub New()
        ' The type is resolved by assembly-qualified name at run time, with no compile-time
        ' reference; throwOnError True makes construction fail if the type cannot be loaded.
        _configType = Type.GetType("TalvoMex.I264Player.MediaReceiver.UdtBitTorrentConfiguration, I264Player.MediaReceiver", True)
        _downloadSpeedLimitConfigProperty = _configType.GetProperty("MaxDownloadKBPS")

    End Sub

End Class
