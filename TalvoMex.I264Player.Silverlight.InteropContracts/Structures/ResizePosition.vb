Namespace Structures

    ''' <summary>
    ''' The edge or corner of the window a resize starts from.
    ''' </summary>
    Public Enum ResizePosition
        North
        South
        East
        West
        NorthEast
        NorthWest
        SouthEast
        SouthWest
    End Enum

End Namespace
