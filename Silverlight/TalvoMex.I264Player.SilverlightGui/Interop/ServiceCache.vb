' Each closed ServiceCache(Of T) has its own shared Value, giving one cached service per
' interface.
Namespace Interop
NotInheritable Class ServiceCache(Of TInterface As Class)
    ''' <summary>
    ''' ServiceManager.GetService fills this field on first request and never clears it.
    ''' </summary>
    Public Shared Value As TInterface
    Private Sub New()

    End Sub
End Class
End Namespace
