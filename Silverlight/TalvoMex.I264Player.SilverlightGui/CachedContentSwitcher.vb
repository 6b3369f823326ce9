' Provides an attached ContentTemplate property for a ContentControl that sets Content from a
' template and keeps each instantiated content in a per-element cache keyed by template. Switching
' back to a template already used reuses the same content object instead of calling LoadContent
' again, so that content keeps its state across switches. The cache is a private attached property
' that GetContentCache creates on first need.
Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Imports System.ComponentModel.Composition.Primitives
Imports TalvoMex.I264Player.SilverlightGui.Interop
Imports System.ComponentModel.Composition.ReflectionModel
Imports System.Windows
Imports System.Windows.Controls

Public NotInheritable Class CachedContentSwitcher
    'This class allows view switching that allows states to be preserved and makes transition animations smooth

    Public Shared ReadOnly ContentTemplateProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("ContentTemplate", GetType(DataTemplate), GetType(CachedContentSwitcher), New PropertyMetadata(DependencyProperty.UnsetValue, New PropertyChangedCallback(AddressOf OnContentTemplateChanged)))

    ''' <summary>
    ''' Holds one dictionary per element; entries are never removed, so every content loaded for an
    ''' element stays referenced for as long as the element holds the cache.
    ''' </summary>
    Private Shared ReadOnly ContentCacheProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("ContenCache", GetType(IDictionary(Of DataTemplate, Object)), GetType(CachedContentSwitcher), New PropertyMetadata(DependencyProperty.UnsetValue, New PropertyChangedCallback(AddressOf OnContentCacheChanged)))

    Private Shared Sub OnContentCacheChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        OnContentCacheChanged(o, DirectCast(e.OldValue, IDictionary(Of DataTemplate, Object)), DirectCast(e.NewValue, IDictionary(Of DataTemplate, Object)))
    End Sub

    Private Shared Sub OnContentCacheChanged(ByVal o As DependencyObject, ByVal oldValue As IDictionary(Of DataTemplate, Object), ByVal newValue As IDictionary(Of DataTemplate, Object))
        'Nothing to do here
    End Sub

    ''' <summary>
    ''' Creates and attaches an empty dictionary on the first call, so callers never receive
    ''' Nothing.
    ''' </summary>
    Private Shared Function GetContentCache(ByVal element As DependencyObject) _
                           As IDictionary(Of DataTemplate, Object)

        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        Dim cache As IDictionary(Of DataTemplate, Object) = DirectCast(element.GetValue(CachedContentSwitcher.ContentCacheProperty), IDictionary(Of DataTemplate, Object))

        If cache Is Nothing Then
            cache = New Dictionary(Of DataTemplate, Object)
            element.SetValue(CachedContentSwitcher.ContentCacheProperty, cache)
        End If

        Return cache
    End Function

    Private Shared Sub OnContentTemplateChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        OnContentTemplateChanged(o, DirectCast(e.OldValue, DataTemplate), DirectCast(e.NewValue, DataTemplate))
    End Sub
    Private Shared Sub OnContentTemplateChanged(ByVal o As DependencyObject, ByVal oldValue As DataTemplate, ByVal newValue As DataTemplate)
        Dim element As ContentControl = TryCast(o, ContentControl)

        ' The property can be attached to any DependencyObject, but a change on anything other
        ' than a ContentControl throws.
        If element Is Nothing Then
            Throw New InvalidOperationException(
                "Source object must be a ContentControl.")
        End If

        ' Clearing the template empties Content but keeps the cached contents, so assigning a
        ' template again later reuses them.
        If newValue Is Nothing Then
            element.Content = Nothing
            Return
        End If

        Dim cache As IDictionary(Of DataTemplate, Object) = GetContentCache(element)
        Dim content As Object = Nothing

        ' Example: setting template A loads and caches content A1, setting B loads B1, and setting
        ' A again finds A1 and shows that same instance.
        If Not cache.TryGetValue(newValue, content) Then
            content = newValue.LoadContent
            cache.Add(newValue, content)
        End If

        element.Content = content
    End Sub

    Public Shared Function GetContentTemplate(ByVal element As DependencyObject) As DataTemplate
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        Return DirectCast(element.GetValue(CachedContentSwitcher.ContentTemplateProperty), DataTemplate)
    End Function

    Public Shared Sub SetContentTemplate(ByVal element As DependencyObject, ByVal value As DataTemplate)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        element.SetValue(CachedContentSwitcher.ContentTemplateProperty, value)
    End Sub

    ''' <summary>
    ''' Private, so the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub
End Class
