' Maps an object of type TSource to and from a JObject through named getter and setter pairs
' registered with Field. Registration is fluent: call Create, then chain Field calls, each of
' which returns the same instance. Serialize and Deserialize then walk the registered pairs. Both
' Field overloads add to both dictionaries, so the two always hold the same keys.
Imports System.Collections.Generic
Imports System.Linq.Expressions
Imports Newtonsoft.Json.Linq

Namespace Serialization
Public Class JsonSerializableImpl(Of TSource)

    Private ReadOnly _getters As New Dictionary(Of String, Func(Of TSource, Object))
    Private ReadOnly _setters As New Dictionary(Of String, Action(Of TSource, Object))

    ''' <summary>
    ''' Writes one property per registered getter, named by its key, holding the value that getter
    ''' returns for o.
    ''' </summary>
    Public Function Serialize(ByVal o As TSource) As JObject
        Dim jo As JObject = New JObject()
        For Each pair As KeyValuePair(Of String, Func(Of TSource, Object)) In _getters
            jo.Add(New JProperty(pair.Key, pair.Value.Invoke(o)))
        Next
        Return jo
    End Function

    ''' <summary>
    ''' Each registered key is read from jobj as Object and passed to its setter, which converts it
    ''' to the field type with CType. Keys in jobj that have no registered setter are ignored.
    ''' </summary>
    Public Sub Deserialize(ByVal o As TSource, ByVal jobj As JObject)
        For Each pair As KeyValuePair(Of String, Action(Of TSource, Object)) In _setters
            pair.Value.Invoke(o, jobj.Value(Of Object)(pair.Key))
        Next
    End Sub

    Public Function Field(Of T)(ByVal getterExpression As Expression(Of Func(Of TSource, T)), ByVal setter As Action(Of TSource, T)) As JsonSerializableImpl(Of TSource)
        If getterExpression Is Nothing Then Throw New ArgumentNullException("getterExpression", "getterExpression is nothing.")
        If setter Is Nothing Then Throw New ArgumentNullException("setter", "setter is nothing.")
        ' The JSON name is derived from the expression, and the compiled expression becomes the
        ' getter, so one lambda supplies both the name and the reader.
        Return Field(ExpressionUtils.GetPropertyNameFromExpression(getterExpression), getterExpression.Compile(), setter)
    End Function

    Public Function Field(Of T)(ByVal fieldName As String, ByVal getter As Func(Of TSource, T), ByVal setter As Action(Of TSource, T)) As JsonSerializableImpl(Of TSource)
        If String.IsNullOrEmpty(fieldName) Then Throw New ArgumentException("fieldName is nothing or empty.", "fieldName")
        If getter Is Nothing Then Throw New ArgumentNullException("getter", "getter is nothing.")
        If setter Is Nothing Then Throw New ArgumentNullException("setter", "setter is nothing.")

        ' Dictionary.Add throws ArgumentException if the same name is registered twice, so each
        ' name maps to exactly one field.
        _getters.Add(fieldName, Function(o As TSource) getter(o))
        _setters.Add(fieldName, Sub(o As TSource, value As Object) setter(o, CType(value, T)))

        Return Me
    End Function

    Public Shared Function Create() As JsonSerializableImpl(Of TSource)
        Return New JsonSerializableImpl(Of TSource)()
    End Function

End Class
End Namespace
