' Renders every child control itself into an off-screen 32-bit ARGB bitmap (_paintCache) and
' copies that bitmap to the screen in OnPaint, while the real child controls are kept hidden.
' BuildCache draws the background, then each child through a painter picked from a shared list,
' and DoesDrawNeeded hides each managed child, recording its previous visibility in
' _controlVisibleStore. Invalidation or text changes in a child queue that child in
' _controlsNeedToRedraw and invalidate the matching panel area; the next OnPaint redraws only the
' queued controls into the cache through DoRedrawControl. Resizing, invalidating or disposing the
' panel itself discards the cache. Mouse input goes to the deepest child under the cursor that
' implements IHandlesMouseEvent, with coordinates translated into that child's space, and the
' DoNotManageDrawing extender property leaves chosen controls out of all of this.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Diagnostics
Imports TalvoMex.I264Player.UnsafeUtils

<ExtenderProvidedProperty()> _
<ProvideProperty("DoNotManageDrawing", GetType(Control))> _
Public Partial Class FlickerFreePanel
    Inherits Panel
    Implements IExtenderProvider

    Private _log As log4net.ILog

    Private Const WS_CLIPCHILDREN As Integer = &H2000000

    ''' <summary>
    ''' Order matters: PickPainter returns the first painter whose CanPaint accepts the control, so
    ''' CustomPaintControlPainter is tried before the label, picture box and panel painters. A
    ''' control that none of them accepts makes PickPainter throw NotSupportedException.
    ''' </summary>
    Shared Sub New()
        _painters.Add(New CustomPaintControlPainter())
        _painters.Add(New LabelPainter())
        _painters.Add(New PictureBoxPainter())
        _painters.Add(New PanelPainter())
    End Sub

    Public Sub New()
        MyBase.New

        InitializeComponent

        ' With AllPaintingInWmPaint and UserPaint, both background and foreground go through
        ' WM_PAINT. OnPaintBackground does nothing at run time, and OnPaint covers the clip area
        ' from the cache.
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)
    End Sub

    #Region " Expose BackColor "

    Public Overrides Property BackColor() As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal value As Global.System.Drawing.Color)
            ' The cached brush is disposed only on a real change, so the next BackColorBrush read
            ' builds a SolidBrush in the new color.
            If (Not Me.BackColor.Equals(value)) Then
                DisposeBackColorBrush()
                MyBase.BackColor = value
            End If
        End Set
    End Property

    #End Region

    #Region " Logging "

    ''' <summary>
    ''' Created on first use and keyed on the runtime type, so a derived panel logs under its own
    ''' type.
    ''' </summary>
    Protected ReadOnly Property Log() As log4net.ILog
        Get
            If _log Is Nothing Then
                _log = LoggingUtils.GetLog(Me.GetType())
            End If

            Return _log
        End Get
    End Property

    #End Region

    #Region " IExtenderProvider Implementation "

    ''' <summary>
    ''' Accepts only controls strictly inside this panel: the panel itself, non-Control objects and
    ''' controls outside its subtree are rejected.
    ''' </summary>
    Public Overridable Function CanExtend(ByVal extendee As Object) As Boolean Implements IExtenderProvider.CanExtend
        Dim ctl As Control = TryCast(extendee, Control)
        If ctl Is Nothing OrElse _
           ctl Is Me OrElse _
           Not Me.IsSelfOrAncestorOf(ctl) Then

            Return False
        Else
            Return True
        End If
    End Function

    <DefaultValue(False)> _
    <ExtenderProvidedProperty()> _
    Public Function GetDoNotManageDrawing(ByVal control As Control) As [Boolean]
        ' True when the control is in the exempt list. Exempt controls are skipped by
        ' DoesDrawNeeded, DrawControl, DoRedrawControl and EnqueueRedrawControl, so they are never
        ' hidden or drawn into the cache.
        Return _controlsDoNotManageDrawing.Contains(control)
    End Function

    <ExtenderProvidedProperty()> _
    Public Sub SetDoNotManageDrawing(ByVal control As Control, ByVal value As [Boolean])
        ' The Contains check keeps the list free of duplicates. Removing a control that is not
        ' listed does nothing.
        If value Then
            If Not _controlsDoNotManageDrawing.Contains(control) Then
                _controlsDoNotManageDrawing.Add(control)
            End If
        Else
            _controlsDoNotManageDrawing.Remove(control)
        End If
    End Sub

    #End Region

    #Region " Cache "

    ''' <summary>
    ''' Full-size bitmap of the panel's composed look. Nothing means it must be rebuilt;
    ''' InvalidateCache sets it to Nothing on resize, on invalidation of the panel itself and on
    ''' disposal.
    ''' </summary>
    Private _paintCache As Bitmap

    Public Function GetNonTransparentRegion() As Region
        Return GetNonTransparentRegion(Me.BackColor)
    End Function

    ''' <summary>
    ''' Builds the cache on demand, then hands it and the color key to
    ''' FrontEnd.CreateNonTransparentRegion. Returns Nothing for a zero-size panel.
    ''' </summary>
    Public Function GetNonTransparentRegion(colorKey As Color) As Region
        If _paintCache Is Nothing Then
            If Me.Width = 0 OrElse _
               Me.Height = 0 Then

                Me.Log.Warn("Cannot create transparent region because width and/or height is 0.")
                Return Nothing
            End If

            Me.BuildCache()
        End If

        ' BuildCache can still return without a bitmap when the size drops to zero while it runs;
        ' that case is reported and Nothing is returned.
        If _paintCache Is Nothing Then
            ErrorReportManager.Instance.GenerateReport("Bug", "_paintCache is null after BuildCache()")
            Return Nothing
        End If

        Return FrontEnd.CreateNonTransparentRegion(_paintCache, colorKey)
    End Function

    ''' <summary>
    ''' The bitmap is disposed before the reference is dropped, so its GDI memory is freed right
    ''' away rather than at collection.
    ''' </summary>
    Private Sub InvalidateCache()
        If _paintCache IsNot Nothing Then
            _paintCache.Dispose()
            _paintCache = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Redraws one queued control into the cache. The first loop walks up from the control, pushing
    ''' each control and its painter, and moves to the parent while the painter needs a background
    ''' and the parent is not the panel. For example, a label in an inner panel that sits in this
    ''' panel, with a painter needing a background, pushes the label and then the inner panel. The
    ''' walk stops there because the inner panel's parent is Me. The second loop then draws the
    ''' inner panel first and the label on top.
    ''' </summary>
    Private Sub DoRedrawControl(controlToDraw As Control, graphics As Graphics)
        If controlToDraw Is Nothing Then
            Throw New ArgumentNullException("controlToDraw", "controlToDraw is null.")
        End If

        If graphics Is Nothing Then
            Throw New ArgumentNullException("graphics", "graphics is null.")
        End If

        If GetDoNotManageDrawing(controlToDraw) Then
            Return
        End If

        ' Clip changes are undone at the end, so they do not leak into the Graphics that
        ' RedrawInvalidatedControls reuses for the next queued control.
        Dim originalState As GraphicsState = graphics.Save()
        ' Panel-space bounds of the target; each ancestor's clip gets this area added back so the
        ' target's area is always repainted.
        Dim rectBounds As Rectangle = GetGlobalBounds(controlToDraw)
        Dim targetControl As Control = controlToDraw
        Dim pendingDraws As New Stack(Of Control)
        Dim pendingPainters As New Stack(Of IControlPainter)
        Do
            pendingDraws.Push(controlToDraw)
            pendingPainters.Push(PickPainter(controlToDraw))

            If controlToDraw.Parent Is Me Then
                Exit Do
            End If

            If Not pendingPainters.Peek.NeedBackground(controlToDraw) Then
                Exit Do
            End If

            ' The parent chain ended at a root without reaching this panel.
            If controlToDraw.Parent Is Nothing Then
                Throw New InvalidOperationException("controlToDraw must be a child control of us.")
            End If

            controlToDraw = controlToDraw.Parent
        Loop

        ' The panel's own background is drawn only if the walk reached a direct child of the panel
        ' and that child still needs a background. It is drawn under the same clip as that child.
        Dim backgroundNeeded As Boolean = controlToDraw.Parent Is Me AndAlso _
           pendingPainters.Peek.NeedBackground(controlToDraw)

        ' Pops the outermost control first, so ancestors are painted beneath their descendants.
        Do While (pendingDraws.Count > 0)
            Dim control As Control = pendingDraws.Pop
            Dim globalBounds As Rectangle = GetGlobalBounds(control)

            ' Clips to this control's bounds, then cuts out every other drawable child except the
            ' next control in the chain, so siblings already correct in the cache are not painted
            ' over. The union then restores the whole target rectangle even where a sibling
            ' overlaps it. DoesDrawNeeded here also records and hides those siblings.
            graphics.SetClip(globalBounds)
            If pendingDraws.Count > 0 Then
                For Each c As Control In control.Controls
                    If c IsNot pendingDraws.Peek() _
                           AndAlso DoesDrawNeeded(c) Then

                        graphics.SetClip(GetGlobalBounds(c), CombineMode.Exclude)
                    End If
                Next

                graphics.SetClip(rectBounds, CombineMode.Union)
            End If

            ' The background is painted once, beneath the outermost control of the chain.
            If backgroundNeeded Then
                DrawBackground(graphics, globalBounds)
                backgroundNeeded = False
            End If

            Log.DebugFormat("DoRedrawControl: {0}", control.Name)

            ' Painters get location and clip rectangle in panel coordinates, because the cache
            ' bitmap uses the panel's client space.
            pendingPainters.Pop.Paint(control, globalBounds.Location, graphics, globalBounds)
        Loop

        ' Painting the target covered its children in the cache, so they are drawn again on top of
        ' it.
        If Me.RecursiveDrawNeeded Then
            For Each child As Control In targetControl.Controls
                DrawControl(child, graphics)
            Next
        End If

        graphics.Restore(originalState)
    End Sub

    ''' <summary>
    ''' Raised only after a complete bitmap has been stored in _paintCache.
    ''' </summary>
    Public Event CacheBuildingComplete As EventHandler

    ''' <summary>
    ''' Does nothing if a cache exists. It takes the size once and draws the background and each
    ''' child into a new bitmap of that size. If the panel's size changes while children are drawn,
    ''' for example because drawing triggers layout, the bitmap is thrown away and the GoTo skips
    ''' Exit Do, so the loop starts again with the new size. On any exception the current size is
    ''' logged and the exception is rethrown.
    ''' </summary>
    Private Sub BuildCache()
        LoggingUtils.Enter(Log, "BuildCache")
        Try
            If _paintCache IsNot Nothing Then
                Return
            End If

            Dim size As Size
            Dim tmpPaintCache As Bitmap
            Do
                size = Me.Size

                If size.Width = 0 OrElse _
                   size.Height = 0 Then

                    Log.Warn("Width or Height is 0.")

                    Return
                End If

                tmpPaintCache = New Bitmap( _
                    width:=size.Width, _
                    height:=size.Height, _
                    format:=PixelFormat.Format32bppArgb)

                Using g As Graphics = Graphics.FromImage(tmpPaintCache)
                    DrawBackground(g, New Rectangle(0, 0, size.Width, size.Height))

                    For Each control As Control In Me.Controls
                        If Not Me.Size.Equals(size) Then
                            g.Dispose()
                            tmpPaintCache.Dispose()
                            GoTo RESTART
                        End If
                        ' Only controls whose Parent is still this panel are drawn here;
                        ' DrawControl descends into their children itself.
                        If control.Parent IsNot Me Then
                            Continue For
                        End If

                        DrawControl(control, g)
                    Next

                    Exit Do
                End Using

RESTART:
            Loop

            ' Stored only after the drawing is complete, so OnPaint and GetNonTransparentRegion
            ' never see a half-drawn bitmap.
            _paintCache = tmpPaintCache

            RaiseEvent CacheBuildingComplete(Me, EventArgs.Empty)
        Catch ex As Exception
            Log.InfoFormat("Width: {0}, Height: {1}", Width, Height)

            Throw
        Finally
            LoggingUtils.Exit(Log, "BuildCache")
        End Try
    End Sub

#End Region

#Region " Drawing "

    ''' <summary>
    ''' Lazily created by BackColorBrush and disposed when BackColor changes or the panel is
    ''' disposed.
    ''' </summary>
    Private _backColorBrush As Brush
    Private _controlsDoNotManageDrawing As New System.Collections.Generic.List(Of Control)
    ''' <summary>
    ''' Controls waiting to be redrawn into the cache. EnqueueRedrawControl keeps out any control
    ''' whose ancestor is also queued.
    ''' </summary>
    Private _controlsNeedToRedraw As New System.Collections.Generic.List(Of Control)
    ''' <summary>
    ''' Visibility each managed control had before the panel hid it; HandleControlRemoved restores
    ''' it when the control leaves.
    ''' </summary>
    Private _controlVisibleStore As New Dictionary(Of Control, Boolean)
    ''' <summary>
    ''' Child under the cursor that receives the forwarded mouse and click events; Nothing means the
    ''' panel handles them itself.
    ''' </summary>
    Private _hoveredControl As IHandlesMouseEvent
    ''' <summary>
    ''' Panel-space rectangles already passed to InvalidateRect since the last paint; OnPaint clears
    ''' the list.
    ''' </summary>
    Private _invalidatedRegions As New System.Collections.Generic.List(Of Rectangle)
    ''' <summary>
    ''' Shared by every instance and filled once by the shared constructor.
    ''' </summary>
    ReadOnly Shared _painters As New System.Collections.Generic.List(Of IControlPainter)

    ''' <summary>
    ''' The Static local builds the structure once per panel, on the first call, taking hwndTrack
    ''' from the handle at that moment. It is re-armed each time the hovered control changes.
    ''' </summary>
    Private Sub CallTrackMouseEvent()
        Static tme As New Native._TRACKMOUSEEVENT() With _
                    {.dwFlags = &H1, _
                     .dwHoverTime = -1, _
                     .hwndTrack = Handle}

        Native.TrackMouseEvent(tme)
    End Sub

    ''' <summary>
    ''' Used only by the opaque path of DrawBackground. A derived class may assign its own brush.
    ''' </summary>
    Protected Overridable Property BackColorBrush() As Brush
        Get
            If _backColorBrush Is Nothing Then
                _backColorBrush = New SolidBrush(Me.BackColor)
            End If

            Return _backColorBrush
        End Get
        Set(value As Brush)
            _backColorBrush = value
        End Set
    End Property

    Private Sub DisposeBackColorBrush()
        If _backColorBrush IsNot Nothing Then
            _backColorBrush.Dispose()
            _backColorBrush = Nothing
        End If
    End Sub

    ''' <summary>
    ''' A translucent back color or a background image is delegated to the base background painting,
    ''' under a clip narrowed to the rectangle that is restored afterwards. An opaque color is a
    ''' plain fill. For example, BackColor alpha 128 takes the base path, and alpha 255 with no
    ''' image takes the fill.
    ''' </summary>
    Protected Overridable Sub DrawBackground(ByVal g As Graphics, ByVal rectangle As Rectangle)
        If Me.BackColor.A < 255 OrElse _
           Me.BackgroundImage IsNot Nothing Then

            Dim oldClip As Region = g.Clip

            g.IntersectClip(rectangle)

            Dim e As New PaintEventArgs(g, rectangle)
            MyBase.OnPaintBackground(e)

            g.SetClip(oldClip, CombineMode.Replace)
        Else
            g.FillRectangle(BackColorBrush, rectangle)
        End If
    End Sub

    ''' <summary>
    ''' True here, so DrawControl and DoRedrawControl descend into child controls. A derived class
    ''' returning False leaves children to the painters.
    ''' </summary>
    Protected Overridable ReadOnly Property RecursiveDrawNeeded() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Besides answering, this has side effects. The first time a control is seen, its Visible
    ''' value is recorded and the control is hidden, so WinForms stops painting it and the panel
    ''' paints it instead. The recorded value is returned. If code later makes a hidden control
    ''' visible again, the record becomes True and the control is hidden again. Exempt controls
    ''' return False and are left untouched.
    ''' </summary>
    Protected Overridable Function DoesDrawNeeded(ByVal ctl As Control) As Boolean
        If GetDoNotManageDrawing(ctl) Then
            Return False
        End If

        Dim visible As Boolean
        ' Registers, and so hides, the descendants of a visible control as well; their results are
        ' not needed here.
        If ctl.Visible Then
            For Each child As Control In ctl.Controls
                DoesDrawNeeded(child)
            Next
        End If

        If Not _controlVisibleStore.ContainsKey(ctl) Then
            visible = ctl.Visible
            _controlVisibleStore.Add(ctl, visible)
            If visible Then
                ctl.Visible = False
            End If
        Else
            visible = _controlVisibleStore(ctl)
            If ctl.Visible Then
                visible = True
                _controlVisibleStore(ctl) = True
                ctl.Visible = False
            End If
        End If

        Return visible
    End Function

    ''' <summary>
    ''' Draws a managed control and, if RecursiveDrawNeeded, its descendants. The painter gets the
    ''' control's true origin, while the clip is cut to the panel. For example, a control at (-10,
    ''' 5) of size 30x20 in a 200x100 panel gets location (-10, 5) and clip (0, 5, 20, 20). A
    ''' control lying fully outside the panel leaves an empty rectangle and is skipped.
    ''' </summary>
    Protected Overridable Sub DrawControl(ByVal ctl As Control, ByVal g As Graphics)
        Log.DebugFormat("DrawControl: {0}", ctl.Name)

        If Not DoesDrawNeeded(ctl) Then
            Return
        End If

        Dim bounds As Rectangle = GetGlobalBounds(ctl)
        Dim location As Point = bounds.Location
        ' The painter receives the control's own origin; only the clip is limited to the panel.
        bounds.Intersect(Me.ClientRectangle)

        If bounds.Width <= 0 OrElse _
           bounds.Height <= 0 OrElse _
           bounds.X < 0 OrElse _
           bounds.Y < 0 Then

            Return
        End If

        g.SetClip(bounds)
        PickPainter(ctl).Paint(ctl, location, g, bounds)

        If Me.RecursiveDrawNeeded Then
            For Each child As Control In ctl.Controls
                DrawControl(child, g)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Ignored while there is no cache, because the next paint rebuilds everything. If the control
    ''' or one of its ancestors is already queued, nothing changes, since redrawing an ancestor also
    ''' redraws its children. Otherwise queued descendants of the control are removed and the
    ''' control is added. For example, with an inner panel queued, an invalidated label inside it is
    ''' skipped; with the label queued, queuing the inner panel replaces it.
    ''' </summary>
    Private Sub EnqueueRedrawControl(ByVal control As Control)
        If _paintCache Is Nothing Then
            Return
        End If

        If GetDoNotManageDrawing(control) Then
            Return
        End If

        If Not _controlsNeedToRedraw.Exists(Function(ctl) ctl.IsSelfOrAncestorOf(control)) Then
            _controlsNeedToRedraw.RemoveAll(Function(ctl) control.IsSelfOrAncestorOf(ctl))
            _controlsNeedToRedraw.Add(control)
        End If
    End Sub

    ''' <summary>
    ''' Descends through GetChildAtPoint, shifting the point into each child's coordinates at every
    ''' step, and keeps the deepest control that implements IHandlesMouseEvent. A non-handling child
    ''' on top of a handling parent therefore leaves the parent as the result.
    ''' </summary>
    Private Function FindHoveredControl(ByVal location As Point) As IHandlesMouseEvent
        Dim result As IHandlesMouseEvent = Nothing
        Dim childControl As Control = Me
        Do
            childControl = childControl.GetChildAtPoint(location)

            If childControl Is Nothing Then
                Return result
            ElseIf TypeOf childControl Is IHandlesMouseEvent Then
                result = DirectCast(childControl, IHandlesMouseEvent)
            End If

            location.Offset(-childControl.Left, _
                            -childControl.Top)
        Loop While childControl.HasChildren

        Return result
    End Function

    ''' <summary>
    ''' Turns a rectangle in the control's coordinates into panel client coordinates by adding the
    ''' location of the control and of each ancestor below the panel. For example, (0, 0, 10, 10) in
    ''' a label at (5, 5) inside a container at (20, 30) becomes (25, 35, 10, 10). Only a control
    ''' with no parent at all throws.
    ''' </summary>
    Private Function GetGlobalBounds(ByVal ctl As Control, ByVal bounds As Rectangle) As Rectangle
        If ctl Is Nothing Then
            Throw New ArgumentNullException("ctl", "ctl is null.")
        End If

        If ctl.Parent Is Nothing Then
            Throw New ArgumentException("ctl must be a child control of us.", "ctl")
        End If

        bounds.Offset(ctl.Location)

        While ctl.Parent IsNot Nothing AndAlso _
              ctl.Parent IsNot Me
            bounds.Offset(ctl.Parent.Location)

            ctl = ctl.Parent
        End While

        Return bounds
    End Function

    ''' <summary>
    ''' GetBounds is taken as relative to the parent GetParent returns, so it is offset by that
    ''' parent's chain unless the parent is the panel.
    ''' </summary>
    Private Function GetGlobalBounds(ByVal ctl As IHandlesMouseEvent) As Rectangle
        If ctl Is Nothing Then
            Throw New ArgumentNullException("ctl", "ctl is null.")
        End If

        Dim globalBounds As Rectangle = ctl.GetBounds
        Dim parent As Control = ctl.GetParent
        If parent Is Nothing Then
            Throw New ArgumentException("ctl must be a child control of us.", "ctl")
        ElseIf parent Is Me Then
            Return globalBounds
        Else
            Return GetGlobalBounds(parent, globalBounds)
        End If
    End Function

    ''' <summary>
    ''' Panel-space bounds of the whole control.
    ''' </summary>
    Private Function GetGlobalBounds(ByVal ctl As Control) As Rectangle
        If ctl Is Nothing Then
            Throw New ArgumentNullException("ctl", "ctl is null.")
        End If

        Return GetGlobalBounds(ctl, New Rectangle(Point.Empty, ctl.Size))
    End Function

    ''' <summary>
    ''' True only when the control and every ancestor below the panel have alpha below 255. Any
    ''' opaque control on the way returns False; a chain that never reaches the panel throws.
    ''' </summary>
    Private Function IsTransparentBackground(ByVal ctl As Control) As Boolean
        If ctl Is Nothing Then
            Throw New ArgumentNullException("ctl", "ctl is null.")
        End If

        Do While True
            If ctl.BackColor.A = 255 Then
                Return False
            ElseIf ctl.Parent Is Me Then
                Return (ctl.BackColor.A < 255)
            ElseIf ctl.Parent Is Nothing Then
                Throw New ArgumentException("Not a child control of us.", "ctl")
            Else
                ctl = ctl.Parent
            End If
        Loop
    End Function

    ''' <summary>
    ''' Touches only controls recorded as visible before the panel hid them. OnResize on Mono calls
    ''' this with True before the base resize and False after.
    ''' </summary>
    Private Sub MonoHack_SetInnerControlInternalVisible(ByVal value As Boolean)
        For Each control As Control In _controlVisibleStore.Keys
            If _controlVisibleStore(control) Then
                FrontEndUtils.MonoHack_SetInternalVisible(control, value)
            End If
        Next
    End Sub

    Private Function PickPainter(ByVal control As Control) As IControlPainter
        For Each painter As IControlPainter In _painters
            If painter.CanPaint(control) Then
                Return painter
            End If
        Next

        Throw New NotSupportedException(String.Format("Can't paint control of type ""{0}"".", control.GetType().Name))
    End Function

    ''' <summary>
    ''' Translates the panel's mouse position into the target's own coordinates. A stack collects
    ''' ancestors from the target's parent up to the panel; the top is popped and checked, and
    ''' Nothing means the chain never reached the panel, giving (0, 0). Otherwise ancestors are
    ''' popped outermost first, subtracting each origin, then the target's bounds origin. For
    ''' example, (50, 60) with a parent at (20, 30) and bounds at (5, 5) gives (25, 25).
    ''' </summary>
    Private Function RecreateMouseEventArgsForChildControl(ByVal control As IHandlesMouseEvent, ByVal originalArgs As MouseEventArgs) As MouseEventArgs
        Dim location As Point = originalArgs.Location
        Dim parents As New Stack(Of Control)
        parents.Push(control.GetParent)

        Do While parents.Peek IsNot Nothing _
                 AndAlso parents.Peek IsNot Me
            parents.Push(parents.Peek.Parent)
        Loop

        If (parents.Pop Is Nothing) Then
            location = Point.Empty
        Else
            Do While parents.Count > 0
                Dim parent As Control = parents.Pop
                location.Offset(-parent.Left, _
                                -parent.Top)
            Loop

            Dim bounds As Rectangle = control.GetBounds
            location.Offset(-bounds.Left, _
                            -bounds.Top)
        End If

        Return New MouseEventArgs( _
            originalArgs.Button, originalArgs.Clicks, _
            location.X, location.Y, originalArgs.Delta)
    End Function

    ''' <summary>
    ''' Needs an existing cache; OnPaint calls this only then. One Graphics serves every queued
    ''' control, each taken from the end of the list and removed before it is drawn.
    ''' </summary>
    Private Sub RedrawInvalidatedControls()
        Using g As Graphics = Graphics.FromImage(_paintCache)
            Do While _controlsNeedToRedraw.Count > 0
                Dim controlToDraw As Control = _controlsNeedToRedraw(_controlsNeedToRedraw.Count - 1)
                _controlsNeedToRedraw.RemoveAt(_controlsNeedToRedraw.Count - 1)

                DoRedrawControl(controlToDraw, g)
            Loop
        End Using

        _controlsNeedToRedraw.Clear()
    End Sub

#End Region

#Region " Events "

    ''' <summary>
    ''' Frees the cache bitmap and the background brush.
    ''' </summary>
    Private Sub FlickerFreePanel_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        InvalidateCache()

        DisposeBackColorBrush()
    End Sub

    ''' <summary>
    ''' Hooks invalidation, text and child add/remove events on the control and, recursively, on its
    ''' current descendants. The ControlAdded hook makes controls nested later get hooked as well.
    ''' </summary>
    Protected Overridable Sub HandleControlAdded(ByVal control As Control)
        AddHandler control.Invalidated, AddressOf OnChildControlInvalidated
        AddHandler control.TextChanged, AddressOf OnChildControlTextChanged
        AddHandler control.ControlAdded, AddressOf OnChildContainerControlAdded
        AddHandler control.ControlRemoved, AddressOf OnChildContainerControlRemoved

        For Each c As Control In control.Controls
            HandleControlAdded(c)
        Next
    End Sub

    ''' <summary>
    ''' Drops queued redraws for the control and its descendants and restores the visibility it had
    ''' before being hidden, so it paints itself again outside the panel. It then unhooks the events
    ''' and recurses.
    ''' </summary>
    Protected Overridable Sub HandleControlRemoved(ByVal control As Control)
        Dim visible As Boolean
        _controlsNeedToRedraw.RemoveAll(Function(ctl) control.IsSelfOrAncestorOf(ctl))
        If _controlVisibleStore.TryGetValue(control, visible) Then
            control.Visible = visible
            _controlVisibleStore.Remove(control)
        End If

        RemoveHandler control.Invalidated, AddressOf OnChildControlInvalidated
        RemoveHandler control.TextChanged, AddressOf OnChildControlTextChanged
        RemoveHandler control.ControlAdded, AddressOf OnChildContainerControlAdded
        RemoveHandler control.ControlRemoved, AddressOf OnChildContainerControlRemoved

        For Each c As Control In control.Controls
            HandleControlRemoved(c)
        Next
    End Sub

    ''' <summary>
    ''' Clicks go to the hovered managed child instead of the panel; in design mode the panel
    ''' behaves normally.
    ''' </summary>
    Protected Overrides Overloads Sub OnClick(ByVal e As EventArgs)
        If _hoveredControl Is Nothing OrElse _
           Me.DesignMode Then

            MyBase.OnClick(e)
        Else
            _hoveredControl.OnClick(e)
        End If
    End Sub

    Protected Overrides Sub OnControlAdded(e As ControlEventArgs)
        MyBase.OnControlAdded(e)

        ' In design mode children are not hooked or hidden, so the designer shows the real
        ' controls.
        If Me.DesignMode Then
            Return
        End If

        HandleControlAdded(e.Control)
    End Sub

    Protected Overrides Sub OnControlRemoved(e As ControlEventArgs)
        MyBase.OnControlRemoved(e)

        If Me.DesignMode Then
            Return
        End If

        HandleControlRemoved(e.Control)
    End Sub

    Private Sub OnChildContainerControlAdded(ByVal sender As Object, ByVal e As ControlEventArgs)
        HandleControlAdded(e.Control)
    End Sub

    Private Sub OnChildContainerControlRemoved(ByVal sender As Object, ByVal e As ControlEventArgs)
        HandleControlRemoved(e.Control)
    End Sub

    ''' <summary>
    ''' Hidden children cannot repaint themselves, so their invalidation becomes a queued cache
    ''' redraw plus an invalidation of the same area of the panel. A rectangle already invalidated
    ''' since the last paint is not sent again.
    ''' </summary>
    Private Sub OnChildControlInvalidated(ByVal sender As Object, ByVal e As InvalidateEventArgs)
        If _paintCache Is Nothing Then
            Return
        End If

        Dim control As Control = DirectCast(sender, Control)
        EnqueueRedrawControl(control)

        Dim globalBound As Rectangle = GetGlobalBounds(control, e.InvalidRect)

        If _invalidatedRegions.Contains(globalBound) Then
            Return
        End If

        _invalidatedRegions.Add(globalBound)
        ' The native call is used instead of Invalidate, so it does not pass through OnInvalidated
        ' and the cache is kept. erase False avoids a background erase.
        Native.InvalidateRect(New Runtime.InteropServices.HandleRef(Me, Handle), _
                              New Native.RECT(globalBound), _
                              False)
    End Sub

    Private Sub OnChildControlTextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' A text change is treated as an invalidation of the whole control.
        OnChildControlInvalidated(sender, _
                                  New InvalidateEventArgs( _
                                            New Rectangle( _
                                                Point.Empty, _
                                                DirectCast(sender, Control).Size)))
    End Sub

    Protected Overrides Sub OnDoubleClick(ByVal e As EventArgs)
        If _hoveredControl Is Nothing OrElse _
           Me.DesignMode Then

            MyBase.OnDoubleClick(e)
        Else
            _hoveredControl.OnDoubleClick(e)
        End If
    End Sub

    ''' <summary>
    ''' Invalidating the panel itself discards the whole cache, so the next paint rebuilds it.
    ''' </summary>
    Protected Overrides Sub OnInvalidated(ByVal e As InvalidateEventArgs)
        MyBase.OnInvalidated(e)

        If Me.DesignMode Then
            Return
        End If

        InvalidateCache()
    End Sub

    Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
        If _hoveredControl Is Nothing OrElse _
           Me.DesignMode Then

            MyBase.OnMouseClick(e)
        Else
            _hoveredControl.OnMouseClick(RecreateMouseEventArgsForChildControl(_hoveredControl, e))
        End If
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
        If _hoveredControl Is Nothing OrElse _
           Me.DesignMode Then

            MyBase.OnMouseDoubleClick(e)
        Else
            _hoveredControl.OnMouseDoubleClick(RecreateMouseEventArgsForChildControl(_hoveredControl, e))
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        If _hoveredControl Is Nothing OrElse _
           Me.DesignMode Then

            MyBase.OnMouseDown(e)
        Else
            _hoveredControl.OnMouseDown(RecreateMouseEventArgsForChildControl(_hoveredControl, e))
        End If
    End Sub

    Protected Overrides Sub OnMouseHover(ByVal e As EventArgs)
        If _hoveredControl Is Nothing OrElse _
           Me.DesignMode Then

            MyBase.OnMouseHover(e)
        Else
            _hoveredControl.OnMouseHover(e)
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the hovered child. On a change, the old one gets MouseLeave, mouse tracking is
    ''' re-armed, and the new one gets MouseEnter. The move itself is then forwarded with translated
    ''' coordinates.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        If Not Me.DesignMode Then
            Dim newHoveredControl As IHandlesMouseEvent = FindHoveredControl(e.Location)
            If newHoveredControl Is _hoveredControl Then
                ' Nothing changed.
            Else
                If _hoveredControl IsNot Nothing Then
                    _hoveredControl.OnMouseLeave(EventArgs.Empty)
                End If

                _hoveredControl = newHoveredControl
                CallTrackMouseEvent()

                If _hoveredControl IsNot Nothing Then
                    _hoveredControl.OnMouseEnter(EventArgs.Empty)
                End If
            End If
        End If

        If _hoveredControl Is Nothing OrElse _
               Me.DesignMode Then

            MyBase.OnMouseMove(e)
        Else
            _hoveredControl.OnMouseMove(RecreateMouseEventArgsForChildControl(_hoveredControl, e))
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        If _hoveredControl Is Nothing OrElse _
           Me.DesignMode Then

            MyBase.OnMouseUp(e)
        Else
            _hoveredControl.OnMouseUp(RecreateMouseEventArgsForChildControl(_hoveredControl, e))
        End If
    End Sub

    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        If _hoveredControl Is Nothing OrElse _
           Me.DesignMode Then

            MyBase.OnMouseWheel(e)
        Else
            _hoveredControl.OnMouseWheel(RecreateMouseEventArgsForChildControl(_hoveredControl, e))
        End If
    End Sub

    ''' <summary>
    ''' Skipped at run time, because OnPaint overwrites the area from the cache and an erase first
    ''' would flicker.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        If Me.DesignMode Then
            MyBase.OnPaintBackground(e)

            Return
        End If

        ' Do nothing.
    End Sub

    ''' <summary>
    ''' At run time, a missing cache is built in full, which makes any queued redraws redundant, so
    ''' the queue is cleared first. Otherwise only the queued controls are redrawn. Only the clip
    ''' rectangle is copied, using SourceCopy so the cache's pixels, alpha included, replace the
    ''' screen's instead of being blended.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        If Me.DesignMode Then
            MyBase.OnPaint(e)
            DrawBackground(e.Graphics, e.ClipRectangle)

            Return
        End If

        Dim paintRect As Rectangle = e.ClipRectangle

        If _paintCache Is Nothing Then
            If Me.Width = 0 OrElse _
               Me.Height = 0 Then

                Log.Warn("Width or Height is 0.")

                Return
            End If

            _controlsNeedToRedraw.Clear()
            BuildCache()
        Else
            RedrawInvalidatedControls()
        End If

        With e.Graphics
            Dim oldCompositingMode As Drawing2D.CompositingMode = .CompositingMode
            .CompositingMode = Drawing2D.CompositingMode.SourceCopy
            .DrawImage(_paintCache, paintRect, paintRect, GraphicsUnit.Pixel)
            .CompositingMode = oldCompositingMode
        End With
        
        ' Lets the same rectangles be invalidated again after this paint.
        _invalidatedRegions.Clear()
    End Sub

    Protected Overrides Sub OnParentVisibleChanged(ByVal e As EventArgs)
        If Me.DesignMode Then
            MyBase.OnParentVisibleChanged(e)

            Return
        End If

        ' Builds the cache as soon as the parent becomes visible, so the first paint only has to
        ' copy it.
        If _paintCache Is Nothing AndAlso _
           Me.Parent.Visible Then

            BuildCache()
        End If

        MyBase.OnParentVisibleChanged(e)
    End Sub

    ''' <summary>
    ''' Any size change discards the cache. On Mono, controls the panel hid are temporarily marked
    ''' internally visible around the base resize.
    ''' </summary>
    Protected Overrides Sub OnResize(eventargs As EventArgs)
        If Me.DesignMode Then
            MyBase.OnResize(eventargs)

            Return
        End If

        InvalidateCache()

        If Utils.IsRunningOnMono Then
            ' With Mono the control may no longer invalidate hidden ones.
            ' We assume within have been hidden.
            MonoHack_SetInnerControlInternalVisible(True)
        End If

        MyBase.OnResize(eventargs)

        If Utils.IsRunningOnMono Then
            MonoHack_SetInnerControlInternalVisible(False)
        End If
    End Sub


#End Region

#Region " Native "

    Protected NotInheritable Class Native

        ''' <summary>
        ''' Native Win32 calls used by the panel.
        ''' </summary>
        <DllImport("user32.dll", EntryPoint:="InvalidateRect", ExactSpelling:=True, CharSet:=CharSet.Auto)> _
        Public Shared Function InvalidateRect(ByVal hWnd As HandleRef, ByRef rect As RECT, ByVal [erase] As Boolean) As Boolean
        End Function

        <DllImport("comctl32.dll", EntryPoint:="_TrackMouseEvent", ExactSpelling:=True)> _
        <CLSCompliant(False)> _
        Public Shared Function TrackMouseEvent(ByVal tme As _TRACKMOUSEEVENT) As Boolean
        End Function

        <DllImport("user32.dll", EntryPoint:="SendMessage", CharSet:=CharSet.Auto)> _
        Public Shared Function SendMessage(ByVal hWnd As HandleRef, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
        End Function

        <DllImport("gdi32.dll", EntryPoint:="BitBlt")> _
        Public Shared Function BitBlt(ByVal hObject As HandleRef, ByVal nXDest As Integer, ByVal nYDest As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hObjSource As HandleRef, ByVal nXSrc As Integer, ByVal nYSrc As Integer, ByVal dwRop As TernaryRasterOperations) As Boolean
        End Function

        <DllImport("gdi32.dll", EntryPoint:="CreateCompatibleDC", ExactSpelling:=True, SetLastError:=True)> _
        Public Shared Function CreateCompatibleDC(ByVal hdc As IntPtr) As IntPtr
        End Function

        <DllImport("gdi32.dll", EntryPoint:="DeleteDC", ExactSpelling:=True, SetLastError:=True)> _
        Public Shared Function DeleteDC(ByVal hdc As IntPtr) As Boolean
        End Function

        <DllImport("gdi32.dll", EntryPoint:="SelectObject", ExactSpelling:=True, SetLastError:=True)> _
        Public Shared Function SelectObject(ByVal hdc As IntPtr, ByVal hgdiobj As IntPtr) As IntPtr
        End Function

        <DllImport("gdi32.dll", EntryPoint:="DeleteObject", ExactSpelling:=True, SetLastError:=True)> _
        Public Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
        End Function

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Edge-based rectangle (left, top, right, bottom). For example, FromXYWH(10, 20, 30, 40)
        ''' gives right 40 and bottom 60, and Size turns it back into 30x40.
        ''' </summary>
        Public Structure RECT
            Public left As Integer
            Public top As Integer
            Public right As Integer
            Public bottom As Integer

            Public Sub New(ByVal left As Integer, ByVal top As Integer, ByVal right As Integer, ByVal bottom As Integer)
                Me.left = left
                Me.top = top
                Me.right = right
                Me.bottom = bottom
            End Sub

            Public Sub New(ByVal r As Rectangle)
                left = r.Left
                top = r.Top
                right = r.Right
                bottom = r.Bottom
            End Sub

            Public Shared Function FromXYWH(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer) As RECT
                Return New RECT(x, y, x + width, y + height)
            End Function

            Public ReadOnly Property Size() As Size
                Get
                    Return New Size(right - left, bottom - top)
                End Get
            End Property
        End Structure

        ''' <summary>
        ''' Sequential layout matches the native structure. cbSize is set from the marshalled size
        ''' in the constructor; CallTrackMouseEvent overrides the default hover time and flags.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)> _
        Public Class _TRACKMOUSEEVENT
            Public cbSize As Integer
            Public dwFlags As Integer
            Public hwndTrack As IntPtr
            Public dwHoverTime As Integer

            Public Sub New()
                cbSize = Marshal.SizeOf(GetType(_TRACKMOUSEEVENT))
                dwHoverTime = 100
            End Sub
        End Class

        ''' <summary>
        ''' Raster operation codes passed as dwRop to BitBlt.
        ''' </summary>
        Public Enum TernaryRasterOperations As UInteger
            SRCCOPY = &HCC0020UI
            SRCPAINT = &HEE0086UI
            SRCAND = &H8800C6UI
            SRCINVERT = &H660046UI
            SRCERASE = &H440328UI
            NOTSRCCOPY = &H330008UI
            NOTSRCERASE = &H1100A6UI
            MERGECOPY = &HC000CAUI
            MERGEPAINT = &HBB0226UI
            PATCOPY = &HF00021UI
            PATPAINT = &HFB0A09UI
            PATINVERT = &H5A0049UI
            DSTINVERT = &H550009UI
            BLACKNESS = &H42UI
            WHITENESS = &HFF0062UI
        End Enum
    End Class

#End Region
End Class
