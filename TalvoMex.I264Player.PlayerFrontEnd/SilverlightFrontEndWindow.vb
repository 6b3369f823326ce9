Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Interfaces
Imports TalvoMex.I264Player.Common.Interfaces.Components
Imports TalvoMex.I264Player.Silverlight.Hosting

''' <summary>
''' The player's main window. It hosts the Silverlight GUI, which draws the whole window, and keeps
''' the video container (made by PlayerCoreServices) over its video area: while video shows, the
''' window is cut away there, except for the regions the GUI draws over the video. When the GUI is
''' ready it is handed the provider of the host services.
''' </summary>
Public Class SilverlightFrontEndWindow
    Implements IPlayerFrontEnd

    Private Const SERVICE_CONSUMER_READY_URL As String = "http://HOSTSERVICE/SERVICE_CONSUMER_READY"
    Private Const ROUND_CORNER_DIAMETER As Integer = 10

    Private _playerCoreServices As PlayerCoreServices
    Private _serviceProvider As HostServiceProvider
    Private ReadOnly _regions As New List(Of Rectangle)
    Private _forceHideVideoArea As Boolean
    Private _enableRoundCorner As Boolean = True
    Private _enableDropFileSupport As Boolean

    Public Event FileDrop As EventHandler(Of FileDropEventArgs)

    Public Event FrontEndClosed As EventHandler Implements IPlayerFrontEnd.Closed

    Friend ReadOnly Property PlayerCoreServices() As PlayerCoreServices
        Get
            Return _playerCoreServices
        End Get
    End Property

    Public Sub Initialize(ByVal services As IPlayerController) Implements IPlayerFrontEnd.Initialize
        _serviceProvider = New HostServiceProvider(Me, services)
        ' PlayerCoreServices queues the making of the video container on this window's thread,
        ' which needs the handle; the engine is set going in the container after that.
        CreateHandle()
        _playerCoreServices = New PlayerCoreServices(Me)
        BeginInvoke(New MethodInvoker(
            Sub()
                _playerCoreServices.Initialize(services)
                AddHandler _playerCoreServices.ContainerWindow.DragEnter, AddressOf OnFileDragEnter
                AddHandler _playerCoreServices.ContainerWindow.DragDrop, AddressOf OnFileDragDrop
            End Sub))
    End Sub

    ''' <summary>
    ''' The GUI asks its host for this address once it has started.
    ''' </summary>
    Private Sub silverlightControl_DownloadUrl(ByVal sender As Object, ByVal url As String) Handles silverlightControl.DownloadUrl
        If url <> SERVICE_CONSUMER_READY_URL Then Return

        Using consumer As New ScriptObject(silverlightControl.ServiceConsumer.GetPointer(), False, SynchronizationContext.Current, Thread.CurrentThread.ManagedThreadId)
            consumer.Invoke("SetServiceProvider", _serviceProvider)
        End Using
    End Sub

    Friend ReadOnly Property SilverlightWindowHandle() As HandleRef
        Get
            Return New HandleRef(silverlightControl, silverlightControl.Handle)
        End Get
    End Property

    Friend Sub FocusSilverlightControl()
        silverlightControl.Focus()
    End Sub

    Public Property ForceHideVideoArea() As Boolean
        Get
            Return _forceHideVideoArea
        End Get
        Set(ByVal value As Boolean)
            _forceHideVideoArea = value
            UpdateRegion()
        End Set
    End Property

    Public Property EnableRoundCorner() As Boolean
        Get
            Return _enableRoundCorner
        End Get
        Set(ByVal value As Boolean)
            _enableRoundCorner = value
            UpdateRegion()
        End Set
    End Property

    Friend Sub AddRegion(ByVal rectangle As Rectangle)
        ' The same region added twice is kept once.
        If Not _regions.Contains(rectangle) Then _regions.Add(rectangle)
        UpdateRegion()
    End Sub

    Friend Sub RemoveRegion(ByVal rectangle As Rectangle)
        _regions.Remove(rectangle)
        UpdateRegion()
    End Sub

    ''' <summary>
    ''' Shows the video container while the engine has video to show and it is not hidden by
    ''' force, and cuts the window to match.
    ''' </summary>
    Friend Sub UpdateRegion()
        Dim container As VideoContainerWindow = If(_playerCoreServices Is Nothing, Nothing, _playerCoreServices.ContainerWindow)
        Dim region As New Region(New Rectangle(Point.Empty, Size))
        If container IsNot Nothing Then
            container.Visible = _playerCoreServices.ShouldDisplayVideoArea AndAlso Not ForceHideVideoArea
            If container.Visible Then
                region.Exclude(RectangleToClient(container.Bounds))
                For Each r As Rectangle In _regions
                    region.Union(r)
                Next
            End If
        End If

        If EnableRoundCorner Then
            Using corners As New GraphicsPath()
                Dim d As Integer = ROUND_CORNER_DIAMETER
                corners.AddArc(0, 0, d, d, 180, 90)
                corners.AddArc(Width - d, 0, d, d, 270, 90)
                corners.AddArc(Width - d, Height - d, d, d, 0, 90)
                corners.AddArc(0, Height - d, d, d, 90, 90)
                region.Intersect(corners)
            End Using
        End If
        Me.Region = region
    End Sub

    ''' <summary>
    ''' On Windows the shell sends dropped files to the window and the video container as
    ''' WM_DROPFILES; elsewhere Windows Forms' drag and drop takes them.
    ''' </summary>
    Public Property EnableDropFileSupport() As Boolean
        Get
            Return _enableDropFileSupport
        End Get
        Set(ByVal value As Boolean)
            _enableDropFileSupport = value
            Dim container As Form = _playerCoreServices.ContainerWindow
            If Utils.IsRunningOnWindows Then
                NativeMethods.DragAcceptFiles(Handle, value)
                NativeMethods.DragAcceptFiles(container.Handle, value)
            Else
                AllowDrop = value
                container.AllowDrop = value
            End If
        End Set
    End Property

    Friend Sub OnWmDropFiles(ByVal m As Message)
        Dim files As New List(Of String)
        Dim count As Integer = CInt(NativeMethods.DragQueryFile(m.WParam, &HFFFFFFFFUI, Nothing, 0))
        For i As Integer = 0 To count - 1
            Dim fileName As New StringBuilder(CInt(NativeMethods.DragQueryFile(m.WParam, CUInt(i), Nothing, 0)) + 1)
            NativeMethods.DragQueryFile(m.WParam, CUInt(i), fileName, fileName.Capacity)
            files.Add(fileName.ToString())
        Next
        NativeMethods.DragFinish(m.WParam)
        RaiseEvent FileDrop(Me, New FileDropEventArgs(files))
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = NativeMessages.WM_DROPFILES Then
            OnWmDropFiles(m)
        Else
            MyBase.WndProc(m)
        End If
    End Sub

    Private Sub OnFileDragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles Me.DragEnter
        e.Effect = If(e.Data.GetDataPresent(DataFormats.FileDrop), DragDropEffects.Copy, DragDropEffects.None)
    End Sub

    Private Sub OnFileDragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles Me.DragDrop
        RaiseEvent FileDrop(Me, New FileDropEventArgs(CType(e.Data.GetData(DataFormats.FileDrop), String())))
    End Sub

    ''' <summary>
    ''' A close by the user or the GUI ends the player through PlayerCoreServices.Shutdown, which
    ''' hides the windows, disposes the engine and exits; the close that the exit makes goes on.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        If e.CloseReason <> CloseReason.ApplicationExitCall AndAlso _playerCoreServices IsNot Nothing Then
            e.Cancel = True
            _playerCoreServices.Shutdown()
        End If
        MyBase.OnFormClosing(e)
    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        RaiseEvent FrontEndClosed(Me, EventArgs.Empty)
    End Sub
End Class
