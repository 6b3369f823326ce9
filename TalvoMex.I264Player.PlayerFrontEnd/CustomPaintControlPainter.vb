''' <summary>
''' Paints any control that implements ICustomPaint by forwarding the painter calls to the control
''' itself. CanPaint only tests the type and never throws. NeedBackground and Paint first run
''' CheckControl, which throws ArgumentException for any other control, so callers should ask
''' CanPaint first. Paint passes the graphics, location and clip rectangle on to the control's own
''' Paint, in that changed order.
''' </summary>
Public Class CustomPaintControlPainter
    Implements IControlPainter

    Public Function CanPaint(ByVal control As System.Windows.Forms.Control) As Boolean Implements IControlPainter.CanPaint
        Return TypeOf control Is ICustomPaint
    End Function

    Private Sub CheckControl(ByVal control As System.Windows.Forms.Control)
        If Not (TypeOf control Is ICustomPaint) Then
            Throw New ArgumentException("We can only paint controls that implements ICustomPaint.", "control")
        End If
    End Sub

    Public Function NeedBackground(ByVal control As System.Windows.Forms.Control) As Boolean Implements IControlPainter.NeedBackground
        CheckControl(control)
        Return CType(control, ICustomPaint).NeedBackground
    End Function

    Public Sub Paint(ByVal control As System.Windows.Forms.Control, ByVal location As System.Drawing.Point, ByVal g As System.Drawing.Graphics, ByVal clipRectangle As System.Drawing.Rectangle) Implements IControlPainter.Paint
        CheckControl(control)
        CType(control, ICustomPaint).Paint(g, location, clipRectangle)
    End Sub


End Class
