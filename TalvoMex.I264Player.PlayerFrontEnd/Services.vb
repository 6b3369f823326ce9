' Connects the Silverlight-hosted player UI to its native desktop window. PlayerWindowServices
' implements IApplicationWindow by acting on a SilverlightFrontEndWindow and on the
' VideoContainerWindow that the window's core services provide, and SettingsManager exposes saving
' of the configuration. Calls that can arrive on the Silverlight thread are queued to the form
' with BeginInvoke, while the others act on the form directly. Window moves and resizes are handed
' to the Windows system loop by posting non-client mouse messages. Mouse presses on the form or
' the video container are rebuilt as client mouse messages and posted to the Silverlight window
' handle.
Imports System.Runtime.InteropServices
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Silverlight.Hosting
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Structures
Imports Point = System.Drawing.Point
Imports Size = System.Drawing.Size
Imports TalvoMex.I264Player.Common.Configuration
''' <summary>
''' Both wrapped windows are held WithEvents, so the Handles clauses on the mouse handlers below
''' hook their events as soon as the constructor assigns the fields.
''' </summary>
Friend Class PlayerWindowServices
    Inherits DispatchObjectImplementerBase
    Implements IApplicationWindow

    Public Sub New(ByVal window As SilverlightFrontEndWindow)
        If window Is Nothing Then
            Throw New System.ArgumentNullException("window", "window is nothing.")
        End If

        Me._window = window
        ' The container comes from the window's core services, so it must already exist when this
        ' object is built; otherwise construction fails rather than leaving a null field that the
        ' mouse and resize members dereference.
        Me._containerWindow = _window.PlayerCoreServices.ContainerWindow
        If _containerWindow Is Nothing Then
            Throw New System.InvalidOperationException("Container window is not created.")
        End If
    End Sub

    'The object window
    Private WithEvents _window As SilverlightFrontEndWindow

    'The video container window
    Private WithEvents _containerWindow As VideoContainerWindow

    Private Sub SendNcMessage(ByVal ht As UInt32)
        ' Only Windows has the system move and size loop this starts; elsewhere nothing is done.
        If Not Utils.IsRunningOnWindows Then Return
        ' Releasing mouse capture first lets the posted non-client press start the system move or
        ' size loop instead of the capturing control keeping the mouse.
        NativeMethods.ReleaseCapture()
        Dim pos As Point = Cursor.Position
        Dim window = New HandleRef(_window, _window.Handle)
        ' The hit-test code in wParam tells Windows which part of the frame was pressed, for
        ' example HTCAPTION for a move, and the message is built from the cursor's current screen
        ' position.
        NativeMethods.PostMessage(window, CUInt(NativeMessages.WM_NCLBUTTONDOWN), New IntPtr(ht), New IntPtr(pos.X Or (CShort(pos.Y) << 16)))
    End Sub

    Public Sub StartMove() Implements IApplicationWindow.StartMove
        SendNcMessage(NativeConstants.HTCAPTION)
    End Sub

    Public Sub StartResize(ByVal position As ResizePosition) Implements IApplicationWindow.StartResize
        ' The frame's hit-test codes in the order of ResizePosition's members.
        Dim codes As UInt32() = {NativeConstants.HTTOP, NativeConstants.HTBOTTOM, NativeConstants.HTRIGHT, NativeConstants.HTLEFT, NativeConstants.HTTOPRIGHT, NativeConstants.HTTOPLEFT, NativeConstants.HTBOTTOMRIGHT, NativeConstants.HTBOTTOMLEFT}
        ' The enum value is used directly as the array index, so ResizePosition's members must
        ' keep the values 0 to 7 in this order; any other value throws IndexOutOfRangeException.
        SendNcMessage(codes(position))
    End Sub

    Public Sub Close() Implements IApplicationWindow.Close
        ' Closing is queued on the form's thread, so this returns before the form has actually
        ' closed.
        _window.BeginInvoke(New MethodInvoker(AddressOf _window.Close))
    End Sub

    Public ReadOnly Property ContainerWindow() As VideoContainerWindow
        Get
            Return _containerWindow
        End Get
    End Property

    Public ReadOnly Property Window() As SilverlightFrontEndWindow
        Get
            Return _window
        End Get
    End Property


    Public ReadOnly Property IsMaximized() As Boolean Implements IApplicationWindow.IsMaximized
        Get
            Return (_window.WindowState = FormWindowState.Maximized)
        End Get
    End Property

    Public ReadOnly Property IsTopMost() As Boolean Implements IApplicationWindow.IsTopMost
        Get
            Return _window.TopMost
        End Get
    End Property

    Public Sub Minimize() Implements IApplicationWindow.Minimize
        _window.WindowState = FormWindowState.Minimized
    End Sub

    Public Sub ToggleMaximized() Implements IApplicationWindow.ToggleMaximized
        ' A minimized window falls to the Else branch, so toggling from minimized maximizes it.
        If _window.WindowState = FormWindowState.Maximized Then
            _window.WindowState = FormWindowState.Normal
        Else
            _window.WindowState = FormWindowState.Maximized
        End If
    End Sub

    Public Sub ToggleTopMost() Implements IApplicationWindow.ToggleTopMost
        _window.TopMost = Not _window.TopMost
    End Sub

    Public Sub SetFullScreenMode(ByVal enabled As Boolean) Implements IApplicationWindow.SetFullScreenMode
        Log.DebugFormat("SetFullScreenMode: {0}", enabled)
        ' Static locals in an instance method keep one copy per PlayerWindowServices instance and
        ' survive between calls.
        Static _isFullScreen As Boolean = False
        Static _frontFullScreenWindowLastBounds As Rectangle = Rectangle.Empty
        ' Returning on an unchanged value keeps the saved normal bounds from being overwritten
        ' with the full-screen bounds, and keeps the MouseMove handler from being attached or
        ' removed twice.
        If enabled = _isFullScreen Then
            Return
        End If

        _isFullScreen = enabled
        ContainerWindow.FullScreen = enabled
        With _window
            _window.EnableRoundCorner = Not enabled
            If enabled Then
                ' The bounds must be saved before they are replaced by the screen's, because the
                ' Else branch restores exactly this rectangle.
                _frontFullScreenWindowLastBounds = .Bounds
                ' Screen.FromControl picks the monitor that holds most of the window, so full
                ' screen covers that monitor and not necessarily the primary one.
                .Bounds = Screen.FromControl(_window).Bounds
                .TopMost = True
                .BringToFront()
                .Activate()
                .Focus()
                .FocusSilverlightControl()
                ' While full screen is on, every mouse move over the video area is reported to the
                ' core services through OnVideoAreaMouseMove.
                AddHandler ContainerWindow.MouseMove, AddressOf OnVideoAreaMouseMove
            Else
                RemoveHandler ContainerWindow.MouseMove, AddressOf OnVideoAreaMouseMove
                .TopMost = False
                .Bounds = _frontFullScreenWindowLastBounds
            End If
        End With
    End Sub

    Public Sub AddRegion(ByVal x As Double, ByVal y As Double, ByVal width As Double, ByVal height As Double) Implements IApplicationWindow.AddRegion
        'since this method run in a different thread(the silverlight thread), we need manually marshall this call
        _window.BeginInvoke(Sub()
                                Dim coreServices = _window.PlayerCoreServices
                                ' Each value is rounded with Math.Round's default
                                ' round-half-to-even rule, so 2.5 becomes 2 and 3.5 becomes 4,
                                ' before becoming whole pixels; the lambda captures x, y, width
                                ' and height.
                                Dim r = New Rectangle(CInt(Math.Round(x)), CInt(Math.Round(y)), CInt(Math.Round(width)), CInt(Math.Round(height)))
                                coreServices.AddRegion(r)
                            End Sub)
    End Sub

    Public Sub RemoveRegion(ByVal x As Double, ByVal y As Double, ByVal width As Double, ByVal height As Double) Implements IApplicationWindow.RemoveRegion
        'since this method run in a different thread(the silverlight thread), we need manually marshall this call
        _window.BeginInvoke(Sub()
                                Dim coreServices = _window.PlayerCoreServices
                                ' Rounds the same way as AddRegion, so the same Double arguments
                                ' produce the same Rectangle.
                                Dim r = New Rectangle(CInt(Math.Round(x)), CInt(Math.Round(y)), CInt(Math.Round(width)), CInt(Math.Round(height)))
                                coreServices.RemoveRegion(r)
                            End Sub)
    End Sub

    Private Sub OnVideoAreaMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' This handler is attached only while full screen is on, through SetFullScreenMode.
        _window.PlayerCoreServices.OnFullScreenVideoAreaMouseMove()
    End Sub

    Public Sub SetCursorVisible(ByVal isVisible As Boolean) Implements IApplicationWindow.SetCursorVisible
        Static _cursorVisible As Boolean = True
        ' Windows counts Cursor.Show and Cursor.Hide calls, and they must be balanced, so only
        ' real changes of state reach them; the state starts as visible.
        If isVisible = _cursorVisible Then
            Return
        End If

        _cursorVisible = isVisible
        If _cursorVisible Then
            Cursor.Show()
        Else
            Cursor.Hide()
        End If
    End Sub

    Private Sub PostMouseMessageToSilverlight(ByVal msg As Integer, ByVal wParam As Integer, ByVal x As Integer, ByVal y As Integer)
        ' The message is posted with PostMessage, which only Windows has.
        If Not Utils.IsRunningOnWindows Then Return
        ' The offsets shift the position by the container's distance from the form; for example,
        ' container Left 100 and form Left 80 give xOffset 20, so e.X 5 is sent as 25.
        Dim xOffset As Integer = _containerWindow.Left - _window.Left
        Dim yOffset As Integer = _containerWindow.Top - _window.Top

        ' The live button state is ORed into wParam on top of whatever the caller passed, so the
        ' extra-button high-word value and the MK_ flags combine.
        Dim btn As System.Windows.Forms.MouseButtons = System.Windows.Forms.Control.MouseButtons
        If (btn And System.Windows.Forms.MouseButtons.Left) = System.Windows.Forms.MouseButtons.Left Then
            wParam = wParam Or NativeConstants.MK_LBUTTON
        End If
        If (btn And System.Windows.Forms.MouseButtons.Right) = System.Windows.Forms.MouseButtons.Right Then
            wParam = wParam Or NativeConstants.MK_RBUTTON
        End If
        If (btn And System.Windows.Forms.MouseButtons.Middle) = System.Windows.Forms.MouseButtons.Middle Then
            wParam = wParam Or NativeConstants.MK_MBUTTON
        End If
        If (btn And System.Windows.Forms.MouseButtons.XButton1) = System.Windows.Forms.MouseButtons.XButton1 Then
            wParam = wParam Or NativeConstants.MK_XBUTTON1
        End If
        If (btn And System.Windows.Forms.MouseButtons.XButton2) = System.Windows.Forms.MouseButtons.XButton2 Then
            wParam = wParam Or NativeConstants.MK_XBUTTON2
        End If
        Dim modifiers As Keys = System.Windows.Forms.Control.ModifierKeys
        If (modifiers And System.Windows.Forms.Keys.Control) = System.Windows.Forms.Keys.Control Then
            wParam = wParam Or NativeConstants.MK_CONTROL
        End If
        If (modifiers And System.Windows.Forms.Keys.Shift) = System.Windows.Forms.Keys.Shift Then
            wParam = wParam Or NativeConstants.MK_SHIFT
        End If
        ' x goes in the low 16 bits and y in the bits above; with x 25 and y 3 the lParam is 25 Or
        ' (3 << 16), which is 196633.
        NativeMethods.PostMessage(_window.SilverlightWindowHandle, msg, New IntPtr(wParam), New IntPtr(x + xOffset Or ((y + yOffset) << 16)))
    End Sub

    Private Sub PostMouseMessageToSilverlight(ByVal e As MouseEventArgs, ByVal lButtonMsg As Integer, ByVal mButtonMsg As Integer, ByVal rButtonMsg As Integer, ByVal xButtonMsg As Integer)
        Dim wParam As Integer
        ' ChooseMouseMessage fills wParam by reference; a negative result means there was no
        ' single known button, and nothing is posted.
        Dim msg As Integer = ChooseMouseMessage(e.Button, lButtonMsg, mButtonMsg, rButtonMsg, xButtonMsg, wParam)
        If msg >= 0 Then
            PostMouseMessageToSilverlight(msg, wParam, e.X, e.Y)
        End If
    End Sub

    ''' <summary>
    ''' Maps the pressed button to its message. Both extra buttons share xButtonMsg and are told
    ''' apart by wParam, whose high word is 1 for XButton1 and 2 for XButton2.
    ''' </summary>
    Private Function ChooseMouseMessage(ByVal button As MouseButtons, ByVal lButtonMsg As Integer, ByVal mButtonMsg As Integer, ByVal rButtonMsg As Integer, ByVal xButtonMsg As Integer, ByRef wParam As Integer) As Integer
        wParam = 0
        Select Case button
            Case Windows.Forms.MouseButtons.Left
                Return lButtonMsg
            Case Windows.Forms.MouseButtons.Middle
                Return mButtonMsg
            Case Windows.Forms.MouseButtons.Right
                Return rButtonMsg
            Case Windows.Forms.MouseButtons.XButton1
                wParam = &H10000
                Return xButtonMsg
            Case Windows.Forms.MouseButtons.XButton2
                wParam = &H20000
                Return xButtonMsg
        End Select
        ' This line is reached for None, or for a value that combines several buttons, since each
        ' Case matches exactly one flag.
        Return -1
    End Function

    'listen mouse event on the container window and redirect to silverlight
    Private Sub _containerWindow_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles _window.MouseDown, _containerWindow.MouseDown
        ' Presses on both the form and the container are forwarded, with the same message choice
        ' for each.
        PostMouseMessageToSilverlight(e, NativeConstants.WM_LBUTTONDOWN, NativeConstants.WM_MBUTTONDOWN, NativeConstants.WM_RBUTTONDOWN, NativeConstants.WM_XBUTTONDOWN)
    End Sub

    Private Sub _containerWindow_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles _window.MouseUp, _containerWindow.MouseUp
        PostMouseMessageToSilverlight(e, NativeConstants.WM_LBUTTONUP, NativeConstants.WM_MBUTTONUP, NativeConstants.WM_RBUTTONUP, NativeConstants.WM_XBUTTONUP)
    End Sub

    Public Sub SetWindowSize(ByVal width As Integer, ByVal height As Integer) Implements IApplicationWindow.SetWindowSize
        ' The new size is applied on the form's thread, and this call returns at once.
        Window.BeginInvoke(Sub() Window.Size = New Size(width, height))
    End Sub

    Public Function IsMouseCursorInRectangle(ByVal left As Integer, ByVal top As Integer, ByVal width As Integer, ByVal height As Integer) As Boolean Implements IApplicationWindow.IsMouseCursorInRectangle
        With _window
            'mouse cursor position relative to the silverlight window
            Dim pos = .PointToClient(System.Windows.Forms.Control.MousePosition)
            ' The rectangle is half-open: with left 10 and width 5, X values 10 to 14 are inside
            ' and 15 is not. A zero or negative width or height always gives False.
            If pos.X < left OrElse pos.X >= left + width OrElse pos.Y < top OrElse pos.Y >= top + height Then
                Return False
            End If

            Return True
        End With
    End Function

    ''' <summary>
    ''' This is the width in pixels of the band along each container edge in which
    ''' OnUpdateResizeHandle shows a resize cursor.
    ''' </summary>
    Property ResizeHandleRegionSize As Integer = 10 Implements IApplicationWindow.ResizeHandleRegionSize

    ''' <summary>
    ''' Only changes the cursor shape to show which edge or corner is under the mouse; it does not
    ''' start a resize.
    ''' </summary>
    Private Sub OnUpdateResizeHandle(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim pos = _containerWindow.PointToClient(System.Windows.Forms.Control.MousePosition)
        Dim s = Me.ResizeHandleRegionSize
        Dim handleResize = CType(Nothing, ResizePosition?)
        Dim h = _containerWindow.Height
        Dim w = _containerWindow.Width

        ' The comparisons are strict, so with width 200 and s 10, X 0 to 9 is the west band, 191
        ' and above is the east band, and 10 to 190 is neither.
        If pos.X < s Then
            If pos.Y < s Then
                handleResize = ResizePosition.NorthWest
            ElseIf pos.Y > (h - s) Then
                handleResize = ResizePosition.SouthWest
            Else
                handleResize = ResizePosition.West
            End If
        ElseIf pos.X > (w - s) Then
            If pos.Y < s Then
                handleResize = ResizePosition.NorthEast
            ElseIf pos.Y > (h - s) Then
                handleResize = ResizePosition.SouthEast
            Else
                handleResize = ResizePosition.East
            End If
        Else
            If pos.Y < s Then
                handleResize = ResizePosition.North
            ElseIf pos.Y > (h - s) Then
                handleResize = ResizePosition.South
            End If
        End If

        ' In the middle column with Y outside both bands, nothing is chosen and the default cursor
        ' is restored.
        If Not handleResize.HasValue Then
            _containerWindow.panVideoContainer.Cursor = Cursors.Default
        Else
            Select Case handleResize.Value
                Case ResizePosition.NorthWest, ResizePosition.SouthEast
                    _containerWindow.panVideoContainer.Cursor = Cursors.SizeNWSE
                Case ResizePosition.NorthEast, ResizePosition.SouthWest
                    _containerWindow.panVideoContainer.Cursor = Cursors.SizeNESW
                Case ResizePosition.North, ResizePosition.South
                    _containerWindow.panVideoContainer.Cursor = Cursors.SizeNS
                Case ResizePosition.West, ResizePosition.East
                    _containerWindow.panVideoContainer.Cursor = Cursors.SizeWE
            End Select
        End If
    End Sub

    Private _showResizeHandle As Boolean
    Property ShowResizeHandle() As Boolean Implements IApplicationWindow.ShowResizeHandle
        Get
            Return _showResizeHandle
        End Get
        Set(ByVal value As Boolean)
            ' The guard keeps the handler from being attached twice, which would run it twice per
            ' move, and from being removed when it was never attached.
            If _showResizeHandle = value Then
                Return
            End If

            _showResizeHandle = value
            If value Then
                AddHandler _containerWindow.panVideoContainer.MouseMove, AddressOf OnUpdateResizeHandle
            Else
                RemoveHandler _containerWindow.panVideoContainer.MouseMove, AddressOf OnUpdateResizeHandle
                ' The cursor is reset because the handler that would change it back is no longer
                ' attached.
                _containerWindow.panVideoContainer.Cursor = Cursors.Default
            End If
        End Set
    End Property

    Public Function GetGlobalMousePosition() As TalvoMex.I264Player.Silverlight.InteropContracts.Structures.Point Implements IApplicationWindow.GetGlobalMousePosition
        ' The position is in screen coordinates, not relative to either window.
        Dim pos = System.Windows.Forms.Control.MousePosition
        Return New TalvoMex.I264Player.Silverlight.InteropContracts.Structures.Point(pos.X, pos.Y)
    End Function
End Class

''' <summary>
''' Exposes saving of the shared configuration through the ISettingManager interface by delegating
''' to ConfigurationManager.
''' </summary>
Public Class SettingsManager
    Inherits DispatchObjectImplementerBase
    Implements ISettingManager
    Public Sub Save() Implements ISettingManager.Save
        ConfigurationManager.Save()
    End Sub
End Class
