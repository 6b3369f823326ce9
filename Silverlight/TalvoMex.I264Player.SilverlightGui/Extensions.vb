' Extension helpers: a hash code that tolerates Nothing, and a check whether an element sits in
' the visual tree under the application's root visual.
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Media

Module Extensions
    <Extension()> _
    Public Function SafeGetHashCode(o As Object) As Integer
        Return If(o Is Nothing, 0, o.GetHashCode)
    End Function

    Private Function IsLoadedImpl(o As DependencyObject) As Boolean
        If o Is Nothing Then
            Return False
        End If

        If o Is Application.Current.RootVisual Then
            Return True
        End If

        ' Climbs one visual parent per call: reaching the root visual means loaded, running out of
        ' parents means not loaded.
        Return IsLoadedImpl(VisualTreeHelper.GetParent(o))
    End Function

    <Extension()> _
    Public Function IsLoaded([Me] As FrameworkElement) As Boolean
        If [Me] Is Nothing Then Throw New ArgumentNullException("[Me]", "[Me] is nothing.")
        Return IsLoadedImpl([Me])
    End Function
End Module
