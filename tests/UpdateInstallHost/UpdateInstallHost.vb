' Test helper: stands in for the player's start, which installs the downloaded updates into the
' installation two folders above this program (UpdateServices.InstallAvailableUpdates).
Module UpdateInstallHost
    Sub Main()
        TalvoMex.I264Player.Update.UpdateServices.InstallAvailableUpdates()
    End Sub
End Module
