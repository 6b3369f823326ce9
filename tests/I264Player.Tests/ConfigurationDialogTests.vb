Imports System.Threading
Imports System.Windows.Forms
Imports TalvoMex.I264Player.Common.Configuration
Imports TalvoMex.I264Player.PlayerCore

' The dialog saves the whole configuration: it runs alone, so no other test's values are saved
' or reloaded meanwhile.
<CollectionDefinition("ConfigurationDialog", DisableParallelization:=True)>
Public Class ConfigurationDialogCollection
End Class

<Collection("ConfigurationDialog")>
Public Class ConfigurationDialogTests
    ' Opens the dialog as a caller of Common does, types a new cache size on the MPlayer page and
    ' clicks OK: the value is in the configuration and in the saved file.
    <Fact>
    Public Sub OkSavesAChangedValue()
        Dim original = ConfigurationManager.GetConfiguration(Of MPlayerConfiguration)().CacheSize
        Dim changed = original + 50
        Dim idle As EventHandler =
            Sub(sender, e)
                Dim dialog = Application.OpenForms.OfType(Of ConfigurationDialog)().FirstOrDefault()
                If dialog Is Nothing OrElse Not dialog.Visible Then Return
                RemoveHandler Application.Idle, idle
                Dim cacheSize = DirectCast(dialog.Controls.Find("nudBufferSize", True).Single(), NumericUpDown)
                Dim page = DirectCast(cacheSize.Parent.Parent, TabPage)
                DirectCast(page.Parent, TabControl).SelectedTab = page
                cacheSize.Focus()
                cacheSize.Value = changed
                Dim ok = DirectCast(dialog.AcceptButton, Button)
                ok.Focus()
                ok.PerformClick()
            End Sub
        ' A reload of the file, a second after its last change, replaces the objects that the dialog
        ' lists while it lists them: the dialog opens once the file has settled.
        Dim configFile = Path.Combine(ConfigurationManager.ProfileDirectory, "i264player.config")
        WaitFor(Function() DateTime.Now - File.GetLastWriteTime(configFile) > TimeSpan.FromSeconds(2), "the configuration file to settle")
        Dim ui As New Thread(Sub()
                                 AddHandler Application.Idle, idle
                                 ConfigurationManager.ShowConfigurationDialog(Nothing)
                             End Sub)
        ui.IsBackground = True
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Try
            Assert.True(ui.Join(60000), "the dialog did not close")
            Assert.Equal(changed, ConfigurationManager.GetConfiguration(Of MPlayerConfiguration)().CacheSize)
            Assert.Contains("""cacheSize"": " & changed, File.ReadAllText(configFile))
        Finally
            ConfigurationManager.GetConfiguration(Of MPlayerConfiguration)().CacheSize = original
            ConfigurationManager.Save()
        End Try
    End Sub
End Class
