Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host


Namespace Silverlight

    ''' <summary>
    ''' Any objects that want to consumer the service will implement this interface.
    ''' </summary>
    Public Interface IServiceConsumer
        ''' <summary>
        ''' The provider is handed over after construction. Until this is called, the consumer has
        ''' no host services.
        ''' </summary>
        Sub SetServiceProvider(ByVal provider As IHostServiceProvider)
    End Interface

End Namespace
