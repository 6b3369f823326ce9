' Mutable key/value holder whose equality and hash code depend on Key alone, so two pairs with the
' same key and different values count as equal.
Imports System

Namespace Data
    Public Class KeyValuePair

        Public Property Key As Object
        Public Property Value As Object

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return Utils.SafeEquals(Of KeyValuePair)(Me, obj, Function(a, b) Object.Equals(a.Key, b.Key))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' A Nothing key hashes to 0, which stays consistent with Equals treating two Nothing
            ' keys as equal.
            If Me.Key Is Nothing Then
                Return 0
            Else
                Return Me.Key.GetHashCode
            End If
        End Function

        Public Sub New()
        End Sub
    End Class
End Namespace
