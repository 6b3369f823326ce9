' Wraps a single string in a dependency property so it can take part in bindings. ToString returns
' that string, and changes reach subclasses through the overridable OnStrChanged hook.
Imports System.Windows

Public Class StringContainer
    Inherits DependencyObject

#Region "Str Property Backing Definitions/Property Changed Callbacks"

    Public Shared ReadOnly StrProperty As DependencyProperty = DependencyProperty.Register("Str", GetType(String), GetType(StringContainer), New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnStrChanged))
    ''' <summary>
    ''' The dependency property system calls this shared callback on a change, and it forwards the
    ''' old and new values to the instance hook.
    ''' </summary>
    Private Shared Sub OnStrChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim strContainer As StringContainer
        strContainer = DirectCast(o, StringContainer)
        If strContainer IsNot Nothing Then strContainer.OnStrChanged(CStr(e.OldValue), CStr(e.NewValue))
    End Sub
    ''' <summary>
    ''' Empty here; subclasses override it to react to Str changes.
    ''' </summary>
    Protected Overridable Sub OnStrChanged(ByVal oldValue As String, ByVal newValue As String)
    End Sub

#End Region

    Public Property Str() As String
        Get
            Return CStr(GetValue(StrProperty))
        End Get
        Set(ByVal value As String)
            SetValue(StrProperty, value)
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return Me.Str
    End Function

End Class
