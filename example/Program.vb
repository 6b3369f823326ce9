Imports TalvoMex.I264Player.Common.Configuration

Module Program
    ''' <summary>
    ''' Dialog windows need the main thread in a single-threaded apartment.
    ''' </summary>
    <STAThread>
    Sub Main()
        ConfigurationManager.ShowConfigurationDialog(Nothing)
    End Sub
End Module
