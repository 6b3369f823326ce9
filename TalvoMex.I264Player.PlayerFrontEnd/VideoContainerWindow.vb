' Keeps a borderless video window aligned with a SilverlightFrontEndWindow owner. Its bounds
' follow the owner's bounds minus the owner margin from PlayerCoreServices, or cover the primary
' screen in full-screen mode. The owner's Resize, LocationChanged and Activated events drive
' SetBoundsForNewSize, SetBounds and SetZOrder. Two one-shot timers repeat the bounds and z-order
' work shortly afterwards. Click and mouse events from the inner video panel are re-raised on the
' form, and dropped files are passed to the owner.
Imports System.Runtime.InteropServices
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Diagnostics
Imports TalvoMex.I264Player.Common.Interop

Public Class VideoContainerWindow
    ''' <summary>
    ''' The logger is looked up by runtime type, so a derived form logs under its own type name.
    ''' </summary>
    Protected ReadOnly Log As log4net.ILog = LoggingUtils.GetLog(Me.GetType())

    ''' <summary>
    ''' Because this field is WithEvents, assigning a new owner moves the Activated, LocationChanged
    ''' and Resize handlers onto that owner.
    ''' </summary>
    Private WithEvents _owner As SilverlightFrontEndWindow
    Private WithEvents _activateTimer As Timer
    Private WithEvents _setBoundsTimer As Timer
    Private _fullScreen As Boolean


    ''' <summary>
    ''' During a resize the window takes the union of its current bounds and the target bounds,
    ''' clipped to the owner's bounds. If that differs from the target, the 10 ms timer snaps it to
    ''' the target later. Example: the owner is (0,0,800,600) with a margin of 10, so the target is
    ''' (10,10,780,580). The current bounds are (10,10,980,780). Width is min(800,990)-10=790 and
    ''' height is min(600,790)-10=590, so the result (10,10,790,590) differs and the timer starts.
    ''' </summary>
    Friend Sub SetBoundsForNewSize()
        If Me.FullScreen Then
            _owner.UpdateRegion()
        Else
            Dim targetBounds = CalculateBounds()

            Dim left As Integer = Math.Max(_owner.Left, Math.Min(targetBounds.X, Me.Left))
            Dim top As Integer = Math.Max(_owner.Top, Math.Min(targetBounds.Y, Me.Top))

            Dim newBounds As New Rectangle( _
                left, _
                top, _
                Math.Min(_owner.Right, Math.Max(Me.Right, targetBounds.Right)) - left, _
                Math.Min(_owner.Bottom, Math.Max(Me.Bottom, targetBounds.Bottom)) - top)

            Me.Bounds = newBounds
            If Not newBounds.Equals(targetBounds) Then
                'make sure that we still have correct bounds after a size change
                _setBoundsTimer.Start()
            Else
                _owner.UpdateRegion()
            End If
        End If
    End Sub

    Public Property FullScreen() As Boolean
        Get
            Return _fullScreen
        End Get
        Set(ByVal value As Boolean)
            ' An unchanged value returns early, so repeated assignments don't reset the bounds.
            If _fullScreen = value Then
                Return
            End If

            ' The value is stored before the bounds change because SetBounds checks FullScreen and
            ' would otherwise only refresh the owner's region.
            _fullScreen = value

            If value Then
                Me.Bounds = Screen.PrimaryScreen.Bounds
            Else
                Me.SetBounds()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the owner's bounds inset by the margin. Example: owner (100,50,800,600) with margins
    ''' left 5, top 20, right 5 and bottom 10 gives (105,70,790,570).
    ''' </summary>
    Private Function CalculateBounds() As Rectangle
        Dim margin As Padding = _owner.PlayerCoreServices.OwnerMargin

        Dim bounds As Rectangle = _owner.Bounds
        bounds.Offset(margin.Left, margin.Top)

        bounds = New Rectangle(bounds.Location, New Size(bounds.Width - margin.Horizontal, bounds.Height - margin.Vertical))
        Return bounds
    End Function

    ''' <summary>
    ''' Unlike SetBoundsForNewSize, this jumps straight to the target bounds and then restores
    ''' stacking relative to the owner.
    ''' </summary>
    Friend Sub SetBounds()
        If Me.FullScreen Then
            _owner.UpdateRegion()
            Return
        End If

        Me.Bounds = CalculateBounds()

        SetZOrder()
    End Sub

    ''' <summary>
    ''' Z-order is applied now and once more 100 ms later; the tick handler stops the timer.
    ''' </summary>
    Private Sub VideoContainerWindow_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Activated
        SetZOrder()
        _activateTimer.Start()
    End Sub

    Public Sub SetMainWindow(ByVal owner As SilverlightFrontEndWindow)
        If owner Is Nothing Then
            Throw New ArgumentNullException("owner", "owner is nothing.")
        End If

        _owner = owner
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' Dropped files go to the owner and bypass the base handler.
        If m.Msg = NativeMessages.WM_DROPFILES Then
            _owner.OnWmDropFiles(m)
        Else
            If m.Msg = &H18 AndAlso Utils.IsRunningOnMono Then
                'mono bug, when window is disabled it responds to mouse input and sets mouse pointer to hand pointer
                DefWndProc(m)
            End If
            MyBase.WndProc(m)
        End If
    End Sub

    Protected Overrides Sub CreateHandle()
        MyBase.CreateHandle()
        Log.Debug("CreateHandle")
    End Sub


    Private Sub VideoContainerWindow_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.VisibleChanged
        If Not Me.Visible Then Return

        If _owner Is Nothing Then Throw New InvalidOperationException("Owner must be set.")


        'set bounds when is unhidden
        Me.SetBounds()
        _owner.UpdateRegion()
        Me.SetZOrder()
    End Sub

    ''' <summary>
    ''' On Windows, SetWindowPos with the owner as the insert-after window places the video window
    ''' directly below the owner, without moving, sizing or activating it.
    ''' </summary>
    Friend Sub SetZOrder()
        If Not Me.Visible Then Return
        ' SetWindowPos is Windows API. Elsewhere the video can't show through the owner's region,
        ' so the video window is raised above the owner instead.
        If Not Utils.IsRunningOnWindows Then
            Me.BringToFront()
            Return
        End If

        ' Static locals in an instance method are per instance. The flag stops re-entry if
        ' messages raised during SetWindowPos lead back here.
        Static isChangingZOrder As Boolean = False
        If isChangingZOrder Then Return

        Log.Debug("Setting z-order")

        isChangingZOrder = True
        Dim videoHandle As New HandleRef(Me, Me.Handle)

        Dim winHandle As HandleRef = New HandleRef(_owner, _owner.Handle)

        'ensure right z-order
        NativeMethods.SetWindowPos(videoHandle, _
                winHandle, 0, 0, 0, 0, _
                SetWindowPosFlags.SWP_NOSIZE Or _
                SetWindowPosFlags.SWP_NOMOVE Or _
                SetWindowPosFlags.SWP_NOACTIVATE _
                )
        isChangingZOrder = False
    End Sub

    ''' <summary>
    ''' Unlike SetMainWindow, this accepts Nothing, which detaches the owner events. Methods that
    ''' read _owner then need an owner set again.
    ''' </summary>
    Public Sub SetOwner(ByVal owner As SilverlightFrontEndWindow)
        _owner = owner
    End Sub

    Private Sub _owner_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles _owner.Activated
        SetZOrder()
    End Sub

    Private Sub _owner_LocationChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _owner.LocationChanged
        SetBounds()
    End Sub

    ''' <summary>
    ''' Stores the owner but shows the window with no WinForms owner, so stacking comes only from
    ''' SetZOrder. An already visible window keeps its current owner.
    ''' </summary>
    Public Shadows Sub Show(ByVal owner As SilverlightFrontEndWindow)
        If owner Is Nothing Then Throw New ArgumentNullException("owner", "owner is nothing.")

        If Me.Visible Then Return
        _owner = owner
        MyBase.Show(Nothing)
    End Sub

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle And Not &H101 'exclude dialog modal frame and window edge

            Return cp
        End Get
    End Property

    Private Sub panVideoContainer_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles panVideoContainer.Click
        Me.OnClick(e)
    End Sub

    Private Sub panVideoContainer_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles panVideoContainer.DoubleClick
        Me.OnDoubleClick(e)
    End Sub

    Private Sub panVideoContainer_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles panVideoContainer.MouseDoubleClick
        Me.OnMouseDoubleClick(MakeMouseEventArgsFromInnerContainer(e))
    End Sub

    Private Sub panVideoContainer_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles panVideoContainer.MouseDown
        Me.OnMouseDown(MakeMouseEventArgsFromInnerContainer(e))
    End Sub

    Private Sub panVideoContainer_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles panVideoContainer.MouseMove
        ' Moves to the same point as the last one are dropped.
        Static lastLocation As Point = Point.Empty
        If e.Location.Equals(lastLocation) Then
            Return
        End If

        lastLocation = e.Location
        Me.OnMouseMove(MakeMouseEventArgsFromInnerContainer(e))
    End Sub

    Private Sub panVideoContainer_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles panVideoContainer.MouseUp
        Me.OnMouseUp(MakeMouseEventArgsFromInnerContainer(e))
    End Sub

    Private Sub panVideoContainer_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles panVideoContainer.MouseWheel
        Me.OnMouseWheel(MakeMouseEventArgsFromInnerContainer(e))
    End Sub
    ''' <summary>
    ''' Shifts panel coordinates by the panel's offset into form coordinates. For example, (5,5) in
    ''' a panel at (20,30) becomes (25,35).
    ''' </summary>
    Private Function MakeMouseEventArgsFromInnerContainer(ByVal e As System.Windows.Forms.MouseEventArgs) As System.Windows.Forms.MouseEventArgs
        Return New System.Windows.Forms.MouseEventArgs(e.Button, e.Clicks, e.X + panVideoContainer.Left, e.Y + panVideoContainer.Top, e.Delta)
    End Function
    Public Sub New()

        InitializeComponent()

        ' The timers are added to this container, which is created here if the designer left it
        ' unset.
        If components Is Nothing Then
            components = New System.ComponentModel.Container
        End If
        _activateTimer = New Timer(components)
        With _activateTimer
            .Enabled = False
            .Interval = 100
        End With

        _setBoundsTimer = New Timer(components)
        With _setBoundsTimer
            .Enabled = False
            .Interval = 10
        End With
    End Sub

    Private Sub _activateTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _activateTimer.Tick
        If _owner IsNot Nothing Then SetZOrder()
        _activateTimer.Stop()
    End Sub

    ''' <summary>
    ''' The timer is stopped first so it fires once per start. SetBounds then applies the exact
    ''' target that SetBoundsForNewSize deferred.
    ''' </summary>
    Private Sub _setBoundsTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _setBoundsTimer.Tick
        _setBoundsTimer.Stop()
        Me.SetBounds()
        _owner.UpdateRegion()
    End Sub
    Private Sub _owner_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles _owner.Resize
        ' Becoming visible raises VisibleChanged, which sets the bounds and z-order before the
        ' resize bounds are applied.
        Me.Visible = _owner.PlayerCoreServices.ShouldDisplayVideoArea AndAlso Not _owner.ForceHideVideoArea
        Me.SetBoundsForNewSize()
    End Sub
End Class
