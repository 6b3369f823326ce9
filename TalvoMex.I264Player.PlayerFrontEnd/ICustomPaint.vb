''' <summary>
''' A control that paints itself onto another Graphics at a given offset (see
''' CustomPaintControlPainter).
''' </summary>
Public Interface ICustomPaint
    ReadOnly Property NeedBackground() As Boolean

    Sub Paint(ByVal g As Graphics, ByVal location As Point, ByVal clipRectangle As Rectangle)
End Interface
