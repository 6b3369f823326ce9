' Converter between Boolean and Visibility that works in either direction of meaning. A Visibility
' input is read as a Boolean, with Visible meaning True. The result can be negated through
' InvertValue, then returned as a Boolean or as Visible/Collapsed depending on the requested
' target type. InvertValue is a plain property, set once in XAML rather than bound.
Imports System.Windows
Imports System.Windows.Data
Imports System.Globalization

Namespace Converters
Public Class BooleanVisibilityConverter
    Implements IValueConverter

    Private _invertValue As Boolean

    Public Property InvertValue() As Boolean
        Get
            Return _invertValue
        End Get
        Set(ByVal value As Boolean)
            _invertValue = value
        End Set
    End Property

    ''' <summary>
    ''' Overridable so subclasses can interpret other inputs. The parameter is unused here but is
    ''' passed through for such overrides.
    ''' </summary>
    Protected Overridable Function ConvertToBoolean(ByVal value As Object,
                                                    ByVal parameter As Object) As Boolean

        ' A boxed Visibility is compared by its numeric value against Visible; any other input
        ' goes through CBool, which throws for unconvertible values.
        Return If(TypeOf value Is Visibility,
                  CByte(value) = Visibility.Visible,
                  CBool(value))
    End Function

    Public Function Convert(ByVal value As Object,
                            ByVal targetType As System.Type,
                            ByVal parameter As Object,
                            ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        Dim b As Boolean = ConvertToBoolean(value, parameter)

        ' With InvertValue set, True becomes Collapsed and a Collapsed input becomes True.
        If InvertValue Then b = Not b

        ' A Boolean target gets the Boolean itself. For example, Visibility.Visible into a Boolean
        ' target yields True, or False when inverted.
        If targetType.Equals(GetType(Boolean)) Then Return b

        Return If(b,
                  Visibility.Visible,
                  Visibility.Collapsed)
    End Function

    Public Function ConvertBack(ByVal value As Object,
                                ByVal targetType As System.Type,
                                ByVal parameter As Object,
                                ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        Throw New NotSupportedException

    End Function

End Class
End Namespace
