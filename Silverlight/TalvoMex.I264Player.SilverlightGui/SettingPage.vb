' Settings page that fetches the network and miscellaneous settings services when it is built,
' then binds to itself so its markup can reach them.
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host
Imports System.Windows.Controls

Partial Public Class SettingPage
    Inherits UserControl

    Property NetworkSettings As INetworkSettings
    Property MiscSettings As IMiscSettings

    Sub New()
        InitializeComponent()
        NetworkSettings = TalvoMex.I264Player.SilverlightGui.Interop.ServiceManager.GetService(Of INetworkSettings)()
        MiscSettings = TalvoMex.I264Player.SilverlightGui.Interop.ServiceManager.GetService(Of IMiscSettings)()
        ' Set after both services are assigned so bindings read filled-in values.
        SelfBinder.DataContext = Me
    End Sub

End Class
