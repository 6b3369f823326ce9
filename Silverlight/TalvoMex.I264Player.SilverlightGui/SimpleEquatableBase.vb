' Gives subclasses value equality and hashing based only on the Key they supply. Two instances are
' equal when their Keys are equal by Object.Equals, and any object that is not a T compares
' unequal.
Imports System

Public MustInherit Class SimpleEquatableBase(Of T As SimpleEquatableBase(Of T))
    Implements IEquatable(Of T)

#Region " Equality members "

    Protected MustOverride ReadOnly Property Key() As Object
    Public Overrides Function GetHashCode() As Integer
        If Key IsNot Nothing Then
            Return Key.GetHashCode()
        End If
        ' An object whose Key is Nothing hashes to -1.
        Return -1
    End Function
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim other As T
        other = TryCast(obj, T)
        If other Is Nothing Then Return False
        Return Equals(other)
    End Function

#End Region

#Region " IEquatable "

    Public Overloads Function Equals(ByVal other As T) As Boolean Implements System.IEquatable(Of T).Equals
        Return Object.Equals(Key, other.Key)
    End Function

#End Region

End Class
