Imports TalvoMex.I264Player.Common.Configuration

<Collection("Configuration file")>
Public Class ConfigurationTests
    <Fact>
    Public Sub SavedValueComesBackAfterReload()
        Dim config = ConfigurationManager.GetConfiguration(Of CommonConfiguration)()
        Dim original = config.LogFilePattern
        Try
            config.LogFilePattern = "saved_*.csv"
            ConfigurationManager.Save()
            ' The unsaved value set after Save is what Reload must drop: the assertion below
            ' passes only if the pattern comes back from the file rather than from the object
            ' still in memory.
            config.LogFilePattern = "unsaved_*.csv"

            ConfigurationManager.Reload()

            Assert.Equal("saved_*.csv", ConfigurationManager.GetConfiguration(Of CommonConfiguration)().LogFilePattern)
            Assert.Contains("saved_*.csv", File.ReadAllText(Path.Combine(ConfigurationManager.ProfileDirectory, config.ConfigurationFileName)))
        Finally
            ' The pattern is restored through a fresh GetConfiguration and saved, so the shared
            ' profile file keeps its earlier pattern for the tests that follow.
            ConfigurationManager.GetConfiguration(Of CommonConfiguration)().LogFilePattern = original
            ConfigurationManager.Save()
        End Try
    End Sub
End Class
