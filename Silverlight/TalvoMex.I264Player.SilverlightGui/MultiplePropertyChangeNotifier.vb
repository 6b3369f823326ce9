' Extends ChangeNotifier so that one value change also raises notifications for a list of extra
' property names. Names are taken from lambda expressions passed to the constructor or to
' AddProperty. OnChanged runs the base handling first, then calls CallNotifier once per stored
' name in the order the names were added.
Imports System.Linq.Expressions

Public Class MultiplePropertyChangeNotifier(Of TValue)
    Inherits ChangeNotifier(Of TValue)

    ''' <summary>
    ''' Built in the constructor, so AddProperty can append to it any time after construction.
    ''' </summary>
    Private _propertyNames As List(Of String)

    Public Sub AddProperty(Of T)(expression As Expression(Of Func(Of T)))
        If expression Is Nothing Then
            Throw New ArgumentNullException("expression", "expression is nothing.")
        End If
        _propertyNames.Add(GetPropertyNameFromExpression(expression))
    End Sub

    Public Overrides Sub OnChanged(newValue As TValue)
        MyBase.OnChanged(newValue)
        For Each propertyName As String In _propertyNames
            CallNotifier(propertyName)
        Next
    End Sub

    Public Sub New(expression As Expression(Of Func(Of TValue)), notifier As Action(Of String), ParamArray additionalPropertyExpressions As Expression(Of Func(Of Object))())
        ' Nothing becomes the default of TValue, e.g. 0 when TValue is Integer.
        Me.New(Nothing, expression, notifier, additionalPropertyExpressions)
    End Sub

    Public Sub New(defaultValue As TValue, expression As Expression(Of Func(Of TValue)), notifier As Action(Of String), ParamArray additionalPropertyExpressions As Expression(Of Func(Of Object))())
        MyBase.New(defaultValue, expression, notifier)
        ' With no extra expressions the ParamArray is an empty array, so the list starts empty
        ' rather than Nothing.
        _propertyNames = additionalPropertyExpressions.Select(New Func(Of Expression(Of Func(Of Object)), String)(AddressOf GetPropertyNameFromExpression)).ToList()
    End Sub
End Class
