Imports TalvoMex.I264Player.Common.Interfaces
Imports TalvoMex.I264Player.Silverlight.Hosting
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host

''' <summary>
''' The provider handed to the GUI: it answers each service by the name of its contract interface,
''' made on the first request and kept; the GUI calls it by name through its DispatchObject.
''' </summary>
Friend Class HostServiceProvider
    Inherits DispatchObjectImplementerBase
    Implements IHostServiceProvider

    ''' <summary>
    ''' Kept for the services that need the window: PlayerWindowServices, LocalFileSystemServices
    ''' and DropFileServices get it directly, and IPlayerCore and IVideoRegionEvent come from its
    ''' PlayerCoreServices.
    ''' </summary>
    Private ReadOnly _window As SilverlightFrontEndWindow
    Private ReadOnly _controller As IPlayerController
    ''' <summary>
    ''' Cache keyed by contract name, so repeated requests for one name return the same instance;
    ''' the dictionary is also the lock object in GetService and Dispose.
    ''' </summary>
    Private ReadOnly _services As New Dictionary(Of String, DispatchObjectImplementerBase)

    Public Sub New(ByVal window As SilverlightFrontEndWindow, ByVal controller As IPlayerController)
        _window = window
        _controller = controller
    End Sub

    Public Function GetService(ByVal serviceName As String) As IComDispatchWrapper Implements IHostServiceProvider.GetService
        ' The lookup and the Add happen under one lock, so two threads asking for one new name get
        ' a single instance; otherwise both could create one and the second Add would throw on the
        ' duplicate key.
        SyncLock _services
            Dim service As DispatchObjectImplementerBase = Nothing
            If Not _services.TryGetValue(serviceName, service) Then
                ' If CreateService throws, nothing is cached, so an unknown name throws again on
                ' each request. Names match case-sensitively: "iplayercore" is not "IPlayerCore".
                service = CreateService(serviceName)
                _services.Add(serviceName, service)
            End If
            Return service
        End SyncLock
    End Function

    Private Function CreateService(ByVal serviceName As String) As DispatchObjectImplementerBase
        Select Case serviceName
            Case "IApplicationWindow" : Return New PlayerWindowServices(_window)
            ' Returns the window's existing object rather than a new one, which is why Dispose
            ' skips it.
            Case "IPlayerCore" : Return _window.PlayerCoreServices
            Case "ISettingManager" : Return New SettingsManager()
            Case "IErrorReporter" : Return New ErrorReporter()
            Case "ILogManager" : Return New LogManager()
            Case "IMiscServices" : Return New MiscServices(_controller)
            Case "IMiscSettings" : Return New MiscSettings()
            Case "INetworkSettings" : Return New NetworkSettings()
            Case "IPersistentStorageProvider" : Return New PersistentStorageProvider()
            Case "ILocalFileSystemServices" : Return New LocalFileSystemServices(_window)
            Case "IDownloadManager" : Return New DownloadManager(_controller)
            Case "IVideoRegionEvent" : Return New VideoRegionEvent(_window.PlayerCoreServices.ContainerWindow)
            Case "IDropFileServices" : Return New DropFileServices(_window)
        End Select
        Throw New ArgumentException("No service is named " & serviceName, "serviceName")
    End Function

    ''' <summary>
    ''' Disposes the services made here; the window's own PlayerCoreServices stays with the window.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' Taking the same lock keeps GetService from adding to the dictionary while it is
            ' being enumerated.
            SyncLock _services
                For Each service In _services.Values
                    If service IsNot _window.PlayerCoreServices Then
                        service.Dispose()
                    End If
                Next
            End SyncLock
        End If
        ' Runs whether or not disposing is True.
        MyBase.Dispose(disposing)
    End Sub
End Class
