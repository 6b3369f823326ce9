' Stand-in for the Silverlight plug-in that hosts the player's GUI (014) in the player's window.
' Neither the plug-in nor a Silverlight runtime can be had here, so this plain control takes its
' place and draws no GUI. In place of the GUI it holds the object the GUI registers for script as
' "IServiceConsumer", which keeps the service provider the host hands over, so the host services
' can be reached by name through IDispatch as the GUI reaches them. Once started it tells its host
' that it is ready by requesting http://HOSTSERVICE/SERVICE_CONSUMER_READY, as the GUI does.
Imports TalvoMex.I264Player.Silverlight.Hosting
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Silverlight

Public Class SilverlightPlugin
    Inherits Control

    Private ReadOnly _serviceConsumer As New ServiceConsumerObject()

    ''' <summary>
    ''' Raised for each address the content requests through its host.
    ''' </summary>
    Public Event DownloadUrl(ByVal sender As Object, ByVal url As String)

    ''' <summary>
    ''' The content's scriptable object named IServiceConsumer.
    ''' </summary>
    Public ReadOnly Property ServiceConsumer() As IComDispatchWrapper
        Get
            Return _serviceConsumer
        End Get
    End Property

    ''' <summary>
    ''' The provider the host handed to IServiceConsumer, or Nothing before that.
    ''' </summary>
    Public ReadOnly Property ServiceProvider() As IHostServiceProvider
        Get
            Return _serviceConsumer.Provider
        End Get
    End Property

    Protected Overrides Sub OnCreateControl()
        MyBase.OnCreateControl()
        ' The content starts once, when the plug-in is first created, and signals after this
        ' message is done.
        BeginInvoke(New MethodInvoker(Sub() RaiseEvent DownloadUrl(Me, "http://HOSTSERVICE/SERVICE_CONSUMER_READY")))
    End Sub

    Private Class ServiceConsumerObject
        Inherits DispatchObjectImplementerBase
        Implements IServiceConsumer

        Public Provider As IHostServiceProvider

        Public Sub SetServiceProvider(ByVal provider As IHostServiceProvider) Implements IServiceConsumer.SetServiceProvider
            Me.Provider = provider
        End Sub
    End Class
End Class
