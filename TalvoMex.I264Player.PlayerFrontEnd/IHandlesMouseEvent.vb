''' <summary>
''' A control drawn by FlickerFreePanel whose real window is hidden: the panel hands it the mouse
''' events, in its own coordinates.
''' </summary>
Public Interface IHandlesMouseEvent
    Sub OnMouseEnter(ByVal e As EventArgs)
    Sub OnMouseLeave(ByVal e As EventArgs)
    Sub OnMouseDown(ByVal e As MouseEventArgs)
    Sub OnMouseUp(ByVal e As MouseEventArgs)
    Sub OnClick(ByVal e As EventArgs)
    Sub OnDoubleClick(ByVal e As EventArgs)
    Sub OnMouseClick(ByVal e As MouseEventArgs)
    Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
    Sub OnMouseHover(ByVal e As EventArgs)
    Sub OnMouseMove(ByVal e As MouseEventArgs)
    Sub OnMouseWheel(ByVal e As MouseEventArgs)

    ''' <summary>
    ''' Bounds relative to the control GetParent returns.
    ''' </summary>
    Function GetBounds() As Rectangle
    Function GetParent() As Control
End Interface
