' Starts the Silverlight application: it initializes the interop service manager, signals the host
' with an asynchronous request whose result is never read, and shows a loading splash screen
' inside a root ContentControl. The main page is built in a later dispatcher pass and then swapped
' into that container. Unhandled exceptions are reported to the host when its provider is ready,
' the video area is hidden, and a message box lets the user close the application window.
Imports System.ComponentModel.Composition
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

Partial Public Class App
    Inherits Application

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Application_Startup(ByVal o As Object, ByVal e As StartupEventArgs) Handles Me.Startup
        Interop.ServiceManager.Initialize()
        Dim service As New System.Net.WebClient
        service.DownloadStringAsync(new System.Uri("http://HOSTSERVICE/SERVICE_CONSUMER_READY"))
        Debug.WriteLine("HasElevatedPermissions: {0}", HasElevatedPermissions)
        Debug.WriteLine("Debugger.IsLogging: {0}", Debugger.IsLogging())

        _rootContainer = New ContentControl() With
           {
               .HorizontalContentAlignment = System.Windows.HorizontalAlignment.Stretch,
               .VerticalContentAlignment = System.Windows.VerticalAlignment.Stretch,
               .Content = New LoadingSplashScreen()
           }
        ' RootVisual is assigned only here; later screens replace the container's Content instead.
        Me.RootVisual = _rootContainer

        ' Queued so Startup returns with the splash screen in place before MainPage_3 is
        ' constructed.
        Deployment.Current.Dispatcher.BeginInvoke(AddressOf InitRootVisual)

    End Sub


    Private _rootContainer As ContentControl

    Private Sub InitRootVisual()
        Log.Debug("InitRootVisual")

        Me.MainPage = New MainPage_3
        ' Formatting and culture-aware bindings in the page follow the current thread culture.
        MainPage.Language = XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)

        _rootContainer.Content = MainPage
        Log.Debug("InitRootVisual complete")
    End Sub


    Public Property MainPage As MainPage_3
    Public Property MessageBox As New System.Lazy(Of MessageBox)
    Private Sub Application_UnhandledException(ByVal sender As Object, ByVal e As ApplicationUnhandledExceptionEventArgs) Handles Me.UnhandledException


        If Utils.IsDesignMode Then
            Debug.WriteLine("Design mode error: {0}", e.ExceptionObject.ToString())
            Exit Sub
        End If

        ' A failed report is caught, so it cannot replace the exception being handled.
        If Interop.ServiceManager.IsProviderReady Then
            Try
                Interop.ServiceManager.GetService(Of IErrorReporter)().ReportError(e.ExceptionObject.ToString())
            Catch ex As Exception
                Debug.Assert(False, "Can't report error: " & ex.ToString)
            End Try

        End If

        Debug.Assert(False, e.ExceptionObject.ToString())
        ' Marking the exception handled keeps the application running, so the message box below
        ' can be shown.
        e.Handled = True

        Interop.ServiceManager.GetService(Of IPlayerCore)().ForceHideVideoArea = True

        With MessageBox.Value
            .Message = My.Resources.Strings.String_UnhandledExceptionMessage
            .VisibleButtons = MessageBoxButtons.OK
            ' Closing the message box closes the host application window.
            AddHandler .Closed, Sub() Interop.ServiceManager.GetService(Of IApplicationWindow)().Close()

            .Show()
        End With

    End Sub
End Class
