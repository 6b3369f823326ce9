' Interface(Of TInterface) throws unless the type is an interface, because the Class constraint
' also admits classes.
Imports System

Namespace Interop
NotInheritable Class Check
    Private Sub New()
    End Sub
    Public Shared Sub [Interface](Of TInterface As Class)()
        If Not GetType(TInterface).IsInterface Then
            Throw New ArgumentException("TInterface must be an interface.", "TInterface")
        End If
    End Sub
End Class
End Namespace
