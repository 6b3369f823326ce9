' Converter that turns a Boolean into one of two visual elements, each built from a DataTemplate
' set as a dependency property. Whenever a template property changes, its change callback runs
' LoadContent once and caches the resulting element. Convert then hands back the cached element,
' so every conversion returns that same instance rather than a fresh copy. Deriving from
' FrameworkElement lets the converter be declared in XAML and have its templates set there. The
' templates must be assigned before conversion, or Convert yields Nothing.
Imports System.Windows
Imports System.Windows.Data
Imports System.Globalization

Namespace Converters
Public Class BooleanToUIElementConverter
    Inherits FrameworkElement
    Implements IValueConverter

    ''' <summary>
    ''' Elements built from the current templates. Each stays Nothing until its template is set, and
    ''' becomes Nothing again if the template is cleared.
    ''' </summary>
    Private _
            trueElement As UIElement,
            falseElement As UIElement

    ''' <summary>
    ''' Registered with a default of Nothing, so no element exists until a template is supplied and
    ''' the callback below fires.
    ''' </summary>
    Public Shared Shadows ReadOnly TrueTemplateProperty As DependencyProperty = _
        DependencyProperty.Register("TrueTemplate", GetType(DataTemplate), GetType(BooleanToUIElementConverter), New PropertyMetadata(Nothing, _
                                                                                                               AddressOf OnTrueTemplateChanged))

    Public Shared Shadows ReadOnly FalseTemplateProperty As DependencyProperty = _
        DependencyProperty.Register("FalseTemplate", GetType(DataTemplate), GetType(BooleanToUIElementConverter), New PropertyMetadata(Nothing, _
                                                                                                                AddressOf OnFalseTemplateChanged))

    Private Shared Sub OnFalseTemplateChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim converter As BooleanToUIElementConverter = CType(o, BooleanToUIElementConverter)
        If Not converter Is Nothing Then
            ' Passes the typed old and new templates to the overridable instance handler, so
            ' subclasses can react to the change.
            converter.OnFalseTemplateChanged(CType(e.OldValue, DataTemplate), CType(e.NewValue, DataTemplate))
        End If
    End Sub

    Protected Overridable Sub OnFalseTemplateChanged(ByVal oldValue As DataTemplate, ByVal newValue As DataTemplate)
        If newValue Is Nothing Then
            falseElement = Nothing
        Else
            ' LoadContent builds a new element tree from the template. Because it runs only here,
            ' one instance is shared by every later Convert call.
            falseElement = newValue.LoadContent
        End If
    End Sub

    Public Property FalseTemplate() As DataTemplate
        Get
            Return GetValue(FalseTemplateProperty)
        End Get
        Set(ByVal value As DataTemplate)
            SetValue(FalseTemplateProperty, value)
        End Set
    End Property

    Private Shared Sub OnTrueTemplateChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim converter As BooleanToUIElementConverter = CType(o, BooleanToUIElementConverter)
        If Not converter Is Nothing Then
            converter.OnTrueTemplateChanged(CType(e.OldValue, DataTemplate), CType(e.NewValue, DataTemplate))
        End If
    End Sub

    Protected Overridable Sub OnTrueTemplateChanged(ByVal oldValue As DataTemplate, ByVal newValue As DataTemplate)
        If newValue Is Nothing Then
            trueElement = Nothing
        Else
            ' Same caching as the false branch. A new TrueTemplate replaces the previously built
            ' element rather than reusing it.
            trueElement = newValue.LoadContent
        End If
    End Sub

    Public Property TrueTemplate() As DataTemplate
        Get
            Return GetValue(TrueTemplateProperty)
        End Get
        Set(ByVal value As DataTemplate)
            SetValue(TrueTemplateProperty, value)
        End Set
    End Property

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Anything other than a Boolean, including Nothing, is rejected, because there is no third
        ' element to return.
        If Not TypeOf value Is Boolean Then Throw New ArgumentException("value must be a boolean", "value")

        ' For example, True yields trueElement and False yields falseElement, whichever instance
        ' is cached at the time of the call.
        Return If(Not CBool(value),
                  falseElement,
                  trueElement)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Elements cannot be mapped back to a Boolean, so only one-way bindings are supported.
        Throw New NotSupportedException
    End Function

End Class
End Namespace
