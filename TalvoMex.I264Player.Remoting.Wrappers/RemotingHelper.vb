Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Ipc
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Runtime.Serialization.Formatters
Imports System.Security.Cryptography
Imports System.Text
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Configuration
Imports TalvoMex.I264Player.Common.Interfaces

Namespace Global.TalvoMex.I264Player.Remoting

    ' ----------------------------------------------------------------------------
    ' Registers the remoting channels. The service host listens on an IPC channel (a named pipe on
    ' Windows, a Unix socket under Mono) named like its kernel objects and after the profile
    ' directory, so that each user and installation reaches its own host. Every other process
    ' listens on an IPC channel of its own for the events the host raises back to it.
    ' ----------------------------------------------------------------------------
    Public NotInheritable Class RemotingHelper
        Private Const FactoryObjectUri As String = "RemotePlayerComponentFactory"

        Private Shared ReadOnly _syncRoot As New Object()
        Private Shared _ipcChannel As IChannel
        Private Shared _tcpChannel As IChannel

        Private Sub New()
        End Sub

        ' The name stays the same for the life of the process, so it is worked out once, when first asked for.
        Private Shared ReadOnly _serverPortName As New Lazy(Of String)(
            Function()
                Using hash = MD5.Create()
                    Dim profileHash As Byte() = hash.ComputeHash(Encoding.UTF8.GetBytes(ConfigurationManager.ProfileDirectory))
                    Return Utils.GenerateObjectName(GetType(RemotingHelper).Assembly, "PlayerServices" & BitConverter.ToString(profileHash, 0, 4).Replace("-", ""))
                End Using
            End Function)

        Private Shared ReadOnly Property ServerPortName() As String
            Get
                Return _serverPortName.Value
            End Get
        End Property

        ' In the service host: listens under the host's name and publishes the component factory.
        ' Returns False when another host holds that name already.
        ' ------------------------------------------------------------------------------------------------------------
        Public Shared Function RegisterServer() As Boolean
            SyncLock _syncRoot
                Try
                    RegisterIpcChannel(ServerPortName)
                Catch ex As Exception
                    Return False
                End Try
                RemotingServices.Marshal(New RemotePlayerComponentFactory(), FactoryObjectUri)
                Return True
            End SyncLock
        End Function

        ' In the other processes: registers the channel that reaches the service host and takes its
        ' events and, with forTcpServers, one that calls tcp:// servers such as the content server.
        ' ------------------------------------------------------------------------------------------------------------
        Public Shared Sub RegisterChannel(forTcpServers As Boolean)
            SyncLock _syncRoot
                If _ipcChannel Is Nothing Then
                    RegisterIpcChannel(ServerPortName & "." & Process.GetCurrentProcess().Id)
                End If
                If forTcpServers AndAlso _tcpChannel Is Nothing Then
                    ' Unnamed, so it stands beside a tcp channel that another part registers.
                    _tcpChannel = New TcpClientChannel(String.Empty, New BinaryClientFormatterSinkProvider())
                    ChannelServices.RegisterChannel(_tcpChannel, False)
                End If
            End SyncLock
        End Sub

        ' Gets the service host's component factory.
        ' ------------------------------------------------------------------------------------------------------------
        Friend Shared Function GetServer() As IPlayerComponentFactory
            RegisterChannel(False)
            Return CType(Activator.GetObject(GetType(IPlayerComponentFactory), String.Format("ipc://{0}/{1}", ServerPortName, FactoryObjectUri)), IPlayerComponentFactory)
        End Function

        ' Gets whether a service host answers on its channel.
        ' ------------------------------------------------------------------------------------------------------------
        Public Shared Function IsServerRunning() As Boolean
            Try
                CType(GetServer(), MarshalByRefObject).GetLifetimeService()
                Return True
            Catch ex As RemotingException
                Return False
            End Try
        End Function

        Private Shared Sub RegisterIpcChannel(portName As String)
            Dim properties As New Hashtable()
            properties("portName") = portName
            ' Events pass delegates and object references, which the default (Low) filter refuses.
            Dim serverProvider As New BinaryServerFormatterSinkProvider()
            serverProvider.TypeFilterLevel = TypeFilterLevel.Full
            Dim channel As New IpcChannel(properties, New BinaryClientFormatterSinkProvider(), serverProvider)
            ChannelServices.RegisterChannel(channel, False)
            _ipcChannel = channel
            ' Under Mono the port is a socket file, which unregistering removes.
            Dim unregister As EventHandler = Sub(sender, e) ChannelServices.UnregisterChannel(channel)
            AddHandler AppDomain.CurrentDomain.ProcessExit, unregister
            AddHandler AppDomain.CurrentDomain.DomainUnload, unregister
        End Sub
    End Class

End Namespace
