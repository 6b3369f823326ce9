' Value converter between a raw numeric binding value and an AspectRatio object, so a control can
' show or pick ratios while the source holds the plain value.
Imports System.Windows.Data
Imports System.Globalization
Imports TalvoMex.I264Player.SilverlightGui.Data

Namespace Converters
Public Class AspectRatioConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' CDbl accepts a number or a numeric string, so an input of "1.5" becomes 1.5, with the
        ' text "1.5" kept as its label.
        Return New AspectRatio(CDbl(value), value.ToString)

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Only AspectRatio instances can go back, and the result is their Value.
        If Not TypeOf value Is AspectRatio Then Throw New NotSupportedException("Type of the value must be AspectRatio.")

        Return CType(value, AspectRatio).Value

    End Function

End Class
End Namespace
