' A list of Object under a non-generic class name, adding no members.
Namespace Data

Public Class ObjectList
    Inherits List(Of Object)
End Class

End Namespace
