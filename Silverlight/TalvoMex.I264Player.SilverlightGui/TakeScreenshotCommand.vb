' Saves a PNG screenshot of the current video to a path the user picks through the host's file
' dialog. The service lookup and the StateChanged subscription are deferred to the dispatcher.
' Each state change re-raises CanExecuteChanged, so availability follows IsVideoPresent.
Imports TalvoMex.I264Player.Silverlight.InteropContracts
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host

Public Class TakeScreenshotCommand
   Inherits PlayerCoreViewModelCommandBase

   Private _service As ILocalFileSystemServices

   Public Sub New()
      If Utils.IsDesignMode Then Return
      Me.Dispatcher.BeginInvoke(DirectCast(Sub()
                                              _service = Interop.ServiceManager.GetService(Of ILocalFileSystemServices)()
                                              AddHandler Me.ViewModel.StateChanged, AddressOf _viewModel_StateChanged
                                           End Sub, Action))
   End Sub

   Public Overrides Function CanExecute(parameter As Object) As Boolean
      Return (Not Utils.IsDesignMode) AndAlso Me.ViewModel IsNot Nothing AndAlso Me.ViewModel.IsVideoPresent
   End Function

   Public Overrides Sub Execute(parameter As Object)
      ' The suggested name is local time formatted as yyyyMMdd-HHmmss with a literal .png suffix.
      ' A cancelled dialog yields a null or empty name, and nothing is saved.
      Dim fileName As String = _service.BrowseForSaveFile("PNG Image|*.png", DateTime.Now.ToString("yyyyMMdd-HHmmss'.png'"))
      If String.IsNullOrEmpty(fileName) Then Return
      Me.ViewModel.TakeScreenshot(fileName)
   End Sub

   Private Sub _viewModel_StateChanged(ByVal sender As Object, ByVal e As EventArgs)
      OnCanExecuteChanged()
   End Sub

End Class
