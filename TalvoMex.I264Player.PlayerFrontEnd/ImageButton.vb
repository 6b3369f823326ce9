' Button drawn from a single horizontal strip image holding four equal-width frames, in the order
' of ButtonState: normal, hover, pressed, disabled. Setting Image locks the control's size to one
' frame, the mouse handlers move _imageIndex between states and invalidate, and CustomPaint copies
' the matching frame out of the strip. Being disabled overrides whatever state the mouse left, and
' the handlers are also exposed through IHandlesMouseEvent so other code can drive them.
Partial Public Class ImageButton

    Private _image AS Image
    Private _imageIndex AS  ButtonState
    ''' <summary>
    ''' Tracks whether the pointer is over the button, so OnMouseUp can return to Hover rather than
    ''' Normal.
    ''' </summary>
    Private _mouseInsideControl As Boolean

    <System.ComponentModel.LocalizableAttribute(False)>
    Public Property Image As Image
        Get
            Return _image
        End Get
        Set(ByVal value As Image)
            If (value Is Me._image) Then
                Return
            End If

            ' The strip is cut into exactly four frames by integer division, so a width not
            ' divisible by 4 is refused; null is allowed and clears the image without touching the
            ' size.
            If (value IsNot Nothing) AndAlso (value.Width Mod 4 > 0) Then
                Throw New ArgumentException(
                    "Width of the image must be multiples of 4.", NameOf(value))
            End If

            Me._image = value
            If (value Is Nothing) Then
                Return
            End If

            ' Minimum, maximum and current size all become one frame, e.g. a 200x50 strip gives a
            ' fixed 50x50 button, so painting into Me.Size never scales the frame.
            Dim isize = New Size(_image.Width \ 4, _image.Height)
            Me.MaximumSize = isize
            Me.MinimumSize = isize
            Me.Size = isize
            Me.Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnMouseEnter(ByVal e As System.EventArgs) Implements IHandlesMouseEvent.OnMouseEnter
        ' In design mode the handler returns before the base call, so the state never changes in
        ' the designer.
        If Me.DesignMode Then Return
        _mouseInsideControl = True
        Me._imageIndex = ButtonState.Hover
        Me.Invalidate()
        MyBase.OnMouseEnter(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As System.EventArgs) Implements IHandlesMouseEvent.OnMouseLeave
        If Me.DesignMode Then Return
        _mouseInsideControl = False
        Me._imageIndex = ButtonState.Normal
        Me.Invalidate()
        MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs) Implements IHandlesMouseEvent.OnMouseDown
        If Me.DesignMode Then Return
        Me._imageIndex = ButtonState.Pressed
        Me.Invalidate()
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs) Implements IHandlesMouseEvent.OnMouseUp
        If Me.DesignMode Then Return
        ' A release after the pointer has left the button falls back to Normal; a release inside
        ' returns to Hover.
        Me._imageIndex = If(Me._mouseInsideControl, ButtonState.Hover, ButtonState.Normal)
        Me.Invalidate()
        MyBase.OnMouseUp(e)
    End Sub

    Protected Overrides Sub OnClick(ByVal e As System.EventArgs) Implements IHandlesMouseEvent.OnClick
        MyBase.OnClick(e)
    End Sub

    Protected Overrides Sub OnDoubleClick(ByVal e As System.EventArgs) Implements IHandlesMouseEvent.OnDoubleClick
        MyBase.OnDoubleClick(e)
    End Sub

    Protected Overrides Sub OnMouseClick(ByVal e As System.Windows.Forms.MouseEventArgs) Implements IHandlesMouseEvent.OnMouseClick
        MyBase.OnMouseClick(e)
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(ByVal e As System.Windows.Forms.MouseEventArgs) Implements IHandlesMouseEvent.OnMouseDoubleClick
        MyBase.OnMouseDoubleClick(e)
    End Sub

    Protected Overrides Sub OnMouseHover(ByVal e As System.EventArgs) Implements IHandlesMouseEvent.OnMouseHover
        MyBase.OnMouseHover(e)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs) Implements IHandlesMouseEvent.OnMouseMove
        MyBase.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnMouseWheel(ByVal e As System.Windows.Forms.MouseEventArgs) Implements IHandlesMouseEvent.OnMouseWheel
        MyBase.OnMouseWheel(e)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        CustomPaint(e.Graphics, Point.Empty, e.ClipRectangle)
    End Sub

    Public Sub New()
        InitializeComponent()
        ' User painting, double buffering and a transparent back color let the frame's transparent
        ' pixels show what lies behind without flicker.
        Me.DoubleBuffered = True
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        Me.BackColor = Color.Transparent
    End Sub

    Private Enum ButtonState As Integer
        Normal = 0
        Hover
        Pressed
        Disabled
    End Enum

#Region "ICustomPaint Members"

    ''' <summary>
    ''' Always True, since the frames are drawn over a transparent back color and leave the
    ''' background to be painted beneath them.
    ''' </summary>
    Private ReadOnly Property ICustomPaint_NeedBackground() As Boolean Implements ICustomPaint.NeedBackground
        Get
            Return True
        End Get
    End Property

    Private Sub CustomPaint(ByVal g As System.Drawing.Graphics, ByVal location As System.Drawing.Point, ByVal clipRectangle As System.Drawing.Rectangle) Implements ICustomPaint.Paint
        If _image Is Nothing Then
            g.FillRectangle(ResPool.GetSolidBrush(Me.ForeColor), clipRectangle)
            Return
        End If

        ' Disabled wins over the mouse state; e.g. with a 200-pixel-wide strip and Pressed (2) the
        ' source rectangle starts at x = 2*200\4 = 100 and is 50 wide.
        Dim imageIndex As Integer = If(Me.Enabled, CInt(_imageIndex), ButtonState.Disabled)

        g.DrawImage(_image, New Rectangle(location, Me.Size),
                    New Rectangle((imageIndex * _image.Width) \ 4, 0, _image.Width \ 4, _image.Height),
                    GraphicsUnit.Pixel)

    End Sub

#End Region

#Region "IHandlesMouseEvent Members"

    Public Function GetBounds() As System.Drawing.Rectangle Implements IHandlesMouseEvent.GetBounds
        Return Me.Bounds
    End Function

    Public Function GetParent() As System.Windows.Forms.Control Implements IHandlesMouseEvent.GetParent
        Return Me.Parent
    End Function

#End Region

End Class
