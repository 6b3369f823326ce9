Imports TalvoMex.I264Player.Silverlight.InteropContracts.Structures

Namespace Host

    ''' <summary>
    ''' Window operations the embedded UI asks its host to perform on the window that contains it.
    ''' </summary>
    Public Interface IApplicationWindow
        Sub StartMove()

        Sub StartResize(ByVal position As ResizePosition)

        Sub Close()

        Sub ToggleMaximized()

        Sub Minimize()

        ''' <summary>
        ''' Toggles the topmost state of the window.
        ''' </summary>
        Sub ToggleTopMost()

        ReadOnly Property IsMaximized() As Boolean

        ReadOnly Property IsTopMost() As Boolean

        ''' <summary>
        ''' When the full screen mode is enabled, we hide some UI element of the hosting window. For example, system
        ''' window caption area is hidden in the full screen mode.
        ''' </summary>
        Sub SetFullScreenMode(ByVal enabled As Boolean)

        ''' <summary>
        ''' A region is given as origin plus size. RemoveRegion takes the same four values, so pass
        ''' exactly what was added.
        ''' </summary>
        Sub AddRegion(ByVal x As Double, ByVal y As Double, ByVal width As Double, ByVal height As Double)

        Sub RemoveRegion(ByVal x As Double, ByVal y As Double, ByVal width As Double, ByVal height As Double)


        Sub SetCursorVisible(ByVal isVisible As Boolean)

        Sub SetWindowSize(ByVal width As Int32, ByVal height As Int32)

        ''' <summary>
        ''' Takes left and top plus a size, not right and bottom. For example, left 10 with width 20
        ''' spans x from 10 to 30.
        ''' </summary>
        Function IsMouseCursorInRectangle(ByVal left As Int32, ByVal top As Int32, ByVal width As Int32, ByVal height As Int32) As Boolean

        Property ShowResizeHandle() As Boolean

        Property ResizeHandleRegionSize() As Int32


        Function GetGlobalMousePosition() As TalvoMex.I264Player.Silverlight.InteropContracts.Structures.Point

        ' NOTE: the parameters should not exceed the safe integer range: [ -(2 ^ 53 - 1), (2 ^ 53 - 1) ] when passing the via javascript object.

        ' NOTE: if the same region being add for twice, the host may simply ignore that.
    End Interface

End Namespace
