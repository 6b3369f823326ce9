''' <summary>
''' Paints a control of the kinds it accepts onto another Graphics at a given offset, as
''' FlickerFreePanel draws its children into its cached image.
''' </summary>
Public Interface IControlPainter
    Function CanPaint(ByVal control As Control) As Boolean

    ''' <summary>
    ''' True when what lies behind the control must be painted first.
    ''' </summary>
    Function NeedBackground(ByVal control As Control) As Boolean

    Sub Paint(ByVal control As Control, ByVal location As Point, ByVal g As Graphics, ByVal clipRectangle As Rectangle)
End Interface
