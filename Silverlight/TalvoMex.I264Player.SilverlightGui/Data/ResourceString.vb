' Wraps a resource lookup by base name and key, read from the executing assembly on first access
' to Value and then kept. Equality and hashing use the two names, and ToString returns the
' looked-up text.
Imports System.Resources
Imports System.Reflection

Namespace Data
Public Class ResourceString
  Private _resourceKey As String
  Private _isLoaded As Boolean
  Private _value As String
  Private _baseName As String

  Public Property BaseName As String
    Get
      Return _baseName
    End Get
    Set(value As String)
      _baseName = value
      _isLoaded = False
    End Set
  End Property

  Public Property ResourceKey As String
    Get
      Return _resourceKey
    End Get
    Set(value As String)
      _resourceKey = value
      _isLoaded = False
    End Set
  End Property

  Public ReadOnly Property Value As String
    Get
      ' A new ResourceManager is built per load; setting BaseName or ResourceKey resets _isLoaded,
      ' so the next read looks the text up again.
      If Not _isLoaded Then
        Dim rm As New ResourceManager(BaseName, Assembly.GetExecutingAssembly)
        _value = rm.GetString(ResourceKey)
        _isLoaded = True
      End If

      Return _value
    End Get
  End Property

#Region "ToString, GetHashCode"
  Public Overrides Function Equals(obj As Object) As Boolean
    Return Utils.SafeEquals(Me, obj, Function(a As ResourceString, b As ResourceString)
                                       Return (String.Equals(a.BaseName, b.BaseName) AndAlso String.Equals(a.ResourceKey, b.ResourceKey))
                                     End Function)
  End Function

  ''' <summary>
  ''' Different pairs can share a hash, e.g. "A"+"BC" and "AB"+"C"; Equals still tells them apart.
  ''' Nothing counts as an empty string here.
  ''' </summary>
  Public Overrides Function GetHashCode() As Integer
    Return (If(BaseName, "") + If(ResourceKey, "")).GetHashCode
  End Function

  Public Overrides Function ToString() As String
    Return Value
  End Function
#End Region
End Class
End Namespace
