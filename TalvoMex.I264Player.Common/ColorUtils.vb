Imports System.Globalization

''' <summary>
''' Helpers functions for <see cref="System.Drawing.Color"/> class.
''' </summary>
Public NotInheritable Class ColorUtils

    Private Sub New()
    End Sub

#Region " Helper functions "

    ''' <summary>
    ''' Converts a <see cref="System.Drawing.Color"/> object to a string.
    ''' </summary>
    ''' <param name="c">The <see cref="System.Drawing.Color"/> object to convert.</param>
    ''' <returns>
    ''' The string represents the <see cref="System.Drawing.Color"/> object.</returns>
    Public Shared Function ToString(ByVal c As Color) As String
        ' Gives '#' then alpha, red, green and blue as two uppercase hex digits each; opaque red
        ' becomes #FFFF0000.
        Return String.Format("#{0:X2}{1:X2}{2:X2}{3:X2}", c.A, c.R, c.G, c.B)
    End Function

    ''' <summary>
    ''' Creates a <see cref="System.Drawing.Color"/> object from a string generated
    ''' from <see cref="ColorUtils.ToString"/> function.
    ''' </summary>
    ''' <param name="s">The string to convert.</param>
    ''' <returns>A <see cref="System.Drawing.Color"/> object.</returns>
    ''' <remarks>The function doesn't detect input string format. So it should be used carefully.
    ''' It may give wrong result if the string isn't generated from <seealso cref="ToString"/>
    ''' function.</remarks>
    Public Shared Function FromString(ByVal s As String) As Color
        If String.IsNullOrEmpty(s) Then
            Throw New ArgumentException("s is nothing or empty.", "s")
        End If

        Dim value As Integer
        ' Exactly eight hex digits must follow '#', so a six-digit #RRGGBB string is rejected.
        ' HexNumber parsing turns values with the top bit set into negative Integers, which
        ' FromArgb reads as ARGB bits.
        If Not (s.StartsWith("#") AndAlso s.Length = 9 AndAlso Integer.TryParse(s.Substring(1), NumberStyles.HexNumber, CultureInfo.InvariantCulture, value)) Then
            Throw New ArgumentException("Not a valid color string.", "s")
        End If

        Return Color.FromArgb(value)
    End Function

#End Region

End Class
