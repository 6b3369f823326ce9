''' <summary>
''' Two relative positions, ancestor and child, for an associated object.
''' </summary>
Public Enum RelativeAssociatedObjectType
    Ancestor
    Child
End Enum
