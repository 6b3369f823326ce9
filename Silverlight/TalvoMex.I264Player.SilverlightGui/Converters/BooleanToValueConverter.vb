' Converter mapping a Boolean to either of two arbitrary objects held in dependency properties, so
' each result can be set or bound in XAML. Deriving from DependencyObject is what lets TrueValue
' and FalseValue be dependency properties. Until they are assigned, both hold
' DependencyProperty.UnsetValue, and Convert returns that marker unchanged. The change callbacks
' route to overridable no-op hooks that subclasses may use to react when a result object is
' replaced.
Imports System.Windows
Imports System.Windows.Data
Imports System.Globalization

Namespace Converters
Public Class BooleanToValueConverter
    Inherits DependencyObject
    Implements IValueConverter

    ''' <summary>
    ''' The default is UnsetValue rather than Nothing, so an unassigned result is distinguishable
    ''' from an explicit Nothing.
    ''' </summary>
    Public Shared Shadows ReadOnly TrueValueProperty As DependencyProperty = _
        DependencyProperty.Register("TrueValue", GetType(Object), GetType(BooleanToValueConverter), New PropertyMetadata(DependencyProperty.UnsetValue, _
                                                                                                                        AddressOf OnTrueValueChanged))

    Public Shared Shadows ReadOnly FalseValueProperty As DependencyProperty = _
        DependencyProperty.Register("FalseValue", GetType(Object), GetType(BooleanToValueConverter), New PropertyMetadata(DependencyProperty.UnsetValue, _
                                                                                                                         AddressOf OnFalseValueChanged))

    Private Shared Sub OnFalseValueChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim converter As BooleanToValueConverter = CType(o, BooleanToValueConverter)
        If Not converter Is Nothing Then
            ' Forwards to the instance hook, which does nothing here and exists only for
            ' subclasses.
            converter.OnFalseValueChanged(e.OldValue, e.NewValue)
        End If
    End Sub

    Protected Overridable Sub OnFalseValueChanged(ByVal oldValue As Object, ByVal newValue As Object)

    End Sub

    Public Property FalseValue() As Object
        Get
            Return GetValue(FalseValueProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(FalseValueProperty, value)
        End Set
    End Property

    Private Shared Sub OnTrueValueChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim converter As BooleanToValueConverter = CType(o, BooleanToValueConverter)
        If Not converter Is Nothing Then
            converter.OnTrueValueChanged(e.OldValue, e.NewValue)
        End If
    End Sub

    ''' <summary>
    ''' Empty by design of this class; overriding it is the only way to observe changes to
    ''' TrueValue.
    ''' </summary>
    Protected Overridable Sub OnTrueValueChanged(ByVal oldValue As Object, ByVal newValue As Object)

    End Sub

    Public Property TrueValue() As Object
        Get
            Return GetValue(TrueValueProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(TrueValueProperty, value)
        End Set
    End Property

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' A Nothing input, such as a null nullable Boolean, is treated as False and gets
        ' FalseValue instead of an error.
        If value Is Nothing Then
            Return FalseValue
        ElseIf Not TypeOf value Is Boolean AndAlso Not TypeOf value Is Boolean? Then
            Throw New ArgumentException("value must be a boolean", "value")
        End If

        ' For example, True returns TrueValue and False returns FalseValue, whatever object each
        ' currently holds.
        Return If(Not CBool(value),
                  FalseValue,
                  TrueValue)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' The mapping is one-way, since the two result objects need not be distinguishable.
        Throw New NotSupportedException

    End Function

End Class
End Namespace
