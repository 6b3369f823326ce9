Imports Microsoft.VisualBasic.ApplicationServices
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Diagnostics
Imports TalvoMex.I264Player.Controller
Imports TalvoMex.I264Player.PlayerFrontEnd
Imports TalvoMex.I264Player.Update

Namespace My

    ''' <summary>
    ''' The player's start, one instance a user: updates downloaded earlier are installed, the
    ''' controller is made and the main window is opened with it. A second start hands its command
    ''' line to the controller and leaves; when the window has closed the controller is disposed.
    ''' </summary>
    Partial Friend Class MyApplication

        Private Shared Shadows ReadOnly Log As log4net.ILog = LoggingUtils.GetStaticLog(GetType(MyApplication))

        Private _controller As DefaultController

        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As StartupEventArgs) Handles Me.Startup
            UnhandledExceptionHandler.Register()
            ErrorReportManager.Instance.EnsureInitialization()
            UpdateServices.InstallAvailableUpdates()

            _controller = New DefaultController()
            _controller.DelayedInitialization()
        End Sub

        Protected Overrides Sub OnCreateMainForm()
            Dim window As New SilverlightFrontEndWindow()
            window.Initialize(_controller)
            Me.MainForm = window
        End Sub

        Private Sub MyApplication_StartupNextInstance(ByVal sender As Object, ByVal e As StartupNextInstanceEventArgs) Handles Me.StartupNextInstance
            Log.InfoFormat("Next instance started with: {0}", String.Join(" ", e.CommandLine))
            _controller.OnStartupNextInstance(e)
        End Sub

        Private Sub MyApplication_Shutdown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shutdown
            _controller.Dispose()
        End Sub
    End Class
End Namespace
