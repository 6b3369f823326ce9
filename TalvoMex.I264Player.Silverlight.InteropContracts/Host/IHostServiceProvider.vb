' Host contract that looks up a host service by name and returns it as an IComDispatchWrapper.
Imports TalvoMex.I264Player.Silverlight.Hosting


Namespace Host


    Public Interface IHostServiceProvider
        Function GetService(ByVal serviceName As String) As IComDispatchWrapper
    End Interface
End Namespace
