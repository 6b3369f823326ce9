''' <summary>
''' Trackbar subclass that lets outside code forward mouse events and request painting through the
''' ICustomPaint and IHandlesMouseEvent interfaces; each mouse handler simply delegates to the base
''' control. Painting for another surface reuses the control's own OnPaint by temporarily moving the
''' Graphics origin to the given location.
''' </summary>
Public Class MACTrackBarEx
    Inherits XComponent.SliderBar.MACTrackBar
    Implements ICustomPaint, IHandlesMouseEvent

    ''' <summary>
    ''' Each Implements clause exposes a protected base handler through IHandlesMouseEvent without
    ''' changing its behavior.
    ''' </summary>
    Protected Overrides Sub OnMouseEnter(ByVal e As System.EventArgs) Implements IHandlesMouseEvent.OnMouseEnter
        MyBase.OnMouseEnter(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As System.EventArgs) Implements IHandlesMouseEvent.OnMouseLeave
        MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs) Implements IHandlesMouseEvent.OnMouseDown
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs) Implements IHandlesMouseEvent.OnMouseUp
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

#Region "ICustomPaint Members"

    Private ReadOnly Property ICustomPaint_NeedBackground() As Boolean Implements ICustomPaint.NeedBackground
        Get
            ' A background is asked for only when the back color is partly or fully transparent.
            Return (Me.BackColor.A < 255)
        End Get
    End Property

    Private Sub ICustomPaint_Paint(ByVal g As System.Drawing.Graphics, ByVal location As System.Drawing.Point, ByVal clipRectangle As System.Drawing.Rectangle) Implements ICustomPaint.Paint

        '' Convert the coordinate to be translated
        Dim currentState As System.Drawing.Drawing2D.GraphicsState = g.Save()
        ' Translation makes OnPaint's control-local drawing land at location; the clip is moved
        ' the opposite way to stay in local coordinates, e.g. location (30,5) turns clip
        ' (40,10,20,20) into (10,5,20,20). The state saved before is restored afterwards so the
        ' caller's Graphics is unchanged.
        g.TranslateTransform(location.X, location.Y)

        '' Convert the clip region accordingly
        clipRectangle.Offset(-location.X, -location.Y)

        '' Re-paint
        Me.OnPaint(New PaintEventArgs(g, clipRectangle))

        '' Restore the coordinate for continuing painting
        g.Restore(currentState)
    End Sub

#End Region

#Region "IHandlesMouseEvent Members"

    ''' <summary>
    ''' Returns Bounds, which are relative to the parent returned by GetParent.
    ''' </summary>
    Public Function GetBounds() As System.Drawing.Rectangle Implements IHandlesMouseEvent.GetBounds
        Return Me.Bounds
    End Function

    Public Function GetParent() As System.Windows.Forms.Control Implements IHandlesMouseEvent.GetParent
        Return Me.Parent
    End Function

#End Region
End Class
