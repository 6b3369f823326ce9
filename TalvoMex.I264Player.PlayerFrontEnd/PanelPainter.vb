''' <summary>
''' Paints a Panel: its back color and background image.
''' </summary>
Public Class PanelPainter
    Implements IControlPainter

    ''' <summary>
    ''' TypeOf also matches subclasses, so a VideoContainerPanel is painted by this painter as well.
    ''' </summary>
    Public Function CanPaint(ByVal control As Control) As Boolean Implements IControlPainter.CanPaint
        Return TypeOf control Is Panel
    End Function

    Public Function NeedBackground(ByVal control As Control) As Boolean Implements IControlPainter.NeedBackground
        ' Any alpha below 255 (for example 128) leaves the color partly see-through, so whatever
        ' lies behind has to be painted first.
        Return control.BackColor.A < &HFF
    End Function

    Public Sub Paint(ByVal control As Control, ByVal location As Point, ByVal g As Graphics, ByVal clipRectangle As Rectangle) Implements IControlPainter.Paint
        FrontEndUtils.PaintControlBackground(control, location, g, clipRectangle)
    End Sub
End Class
