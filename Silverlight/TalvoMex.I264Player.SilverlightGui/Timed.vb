Imports System
Imports System.Collections.Generic
Imports System.Globalization

''' <summary>
''' Pairs a value with a timestamp. Equality, hashing and the operators all use both members. A
''' default instance holds the default timestamp and the default value.
''' </summary>
Public Structure Timed(Of T)

#Region "Properties"

    Private _timestamp As DateTimeOffset
    Property Timestamp() As DateTimeOffset
        Get
            Return _timestamp
        End Get
        Set(ByVal value As DateTimeOffset)
            _timestamp = value
        End Set
    End Property

    Private _value As T
    Property Value() As T
        Get
            Return Me._value
        End Get
        Set(ByVal value As T)
            Me._value = value
        End Set
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Creates a timed value structure.
    ''' </summary>
    ''' <param name="value">The element's value.</param><param name="timestamp">The element's timestamp.</param>
    Public Sub New(ByVal value As T, ByVal timestamp As DateTimeOffset)
        Me.Timestamp = timestamp
        Me.Value = value
    End Sub

#End Region

#Region "Equality members"

    ''' <summary>
    ''' Indicates whether a Timed(Of T) is equal to another object.
    ''' </summary>
    ''' <returns>true if the other parameter is a Timed(Of T) and its Timestamp and Value members are the equal to those of the current Timed(Of T); otherwise, false.</returns>
    ''' <param name="obj">The object to compare with the current Timed(Of T).</param>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' A Timed of a different T is never equal.
        If Not TypeOf obj Is Timed(Of T) Then Return False
        Dim other As Timed(Of T) = DirectCast(obj, Timed(Of T))
        ' DateTimeOffset equality compares instants, so the same moment expressed with different
        ' offsets counts as equal.
        If Not other.Timestamp.Equals(Me.Timestamp) Then Return False
        ' The default comparer uses IEquatable(Of T) when T implements it and accepts Nothing
        ' values.
        If Not EqualityComparer(Of T).Default.Equals(Me.Value, other.Value) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Returns an implementation-specific hash code for the current Timed(Of T).
    ''' </summary>
    ''' <returns>An implementation-specific hash code for the current Timed(Of T).</returns>
    Public Overrides Function GetHashCode() As Integer
        ' A Nothing value hashes to a fixed constant instead of throwing.
        Dim vhcCode As Integer = If(Me.Value Is Nothing, 1979, Me.Value.GetHashCode())
        ' Equal timestamps and equal values give equal hashes, which keeps this consistent with
        ' Equals.
        Return Me.Timestamp.GetHashCode() Xor vhcCode
    End Function

    ''' <summary>
    ''' Returns a string representation of the current Timed(Of T).
    ''' </summary>
    ''' <returns>The string representation consists of the textual representation of the Value followed by the textual representation of the Timestamp separated by an @ sign.</returns>
    Public Overrides Function ToString() As String
        ' Example: Value 42 gives "42@" followed by the timestamp. Both parts use the current
        ' culture, so the text is for display, not parsing.
        Return String.Format(CultureInfo.CurrentCulture, "{0}@{1}", Me.Value, Me.Timestamp)
    End Function

#End Region

#Region "Operators"

    ''' <summary>
    ''' Indicates whether two Timed(Of T) instances are equal.
    ''' </summary>
    ''' <returns>true if the values of Timestamp and Value are equal; otherwise, false.</returns>
    ''' <param name="first">The first Timed(Of T) to compare.</param><param name="second">The second Timed(Of T) to compare.</param>
    Public Shared Operator =(ByVal first As Timed(Of T), ByVal second As Timed(Of T)) As Boolean
        ' Both operators delegate to Equals, which boxes second.
        Return first.Equals(second)
    End Operator

    ''' <summary>
    ''' Indicates whether two Timed(Of T) instances are not equal.
    ''' </summary>
    ''' <returns>true if the values of Timestamp and Value are unequal; otherwise, false.</returns>
    ''' <param name="first">The first Timed(Of T) to compare.</param><param name="second">The second Timed(Of T) to compare.</param>
    Public Shared Operator <>(ByVal first As Timed(Of T), ByVal second As Timed(Of T)) As Boolean
        Return Not first.Equals(second)
    End Operator

#End Region

End Structure
