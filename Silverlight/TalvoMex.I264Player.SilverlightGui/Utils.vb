Imports System.Collections.Generic
Imports System.ComponentModel

Public Class ChangeNotifierChangedEventArgs(Of TValue)
  Inherits EventArgs

  Public Sub New(oldValue As TValue, newValue As TValue)
    MyBase.New()

    _OldValue = oldValue
    _NewValue = newValue
  End Sub

  Public ReadOnly Property OldValue() As TValue
    Get
      Return _OldValue
    End Get
  End Property
  Private _OldValue As TValue

  Public ReadOnly Property NewValue() As TValue
    Get
      Return _NewValue
    End Get
  End Property
  Private _NewValue As TValue
End Class

''' <summary>
''' Holds one property value. Each change raises Changed and then calls the notifier with the
''' property name taken from the expression.
''' </summary>
Public Class ChangeNotifier(Of TValue)

#Region "Notifiers"

  Public Event Changed As EventHandler(Of ChangeNotifierChangedEventArgs(Of TValue))

  ''' <summary>Gets the action used to notify.</summary>
  Private notifier As Action(Of String)
  ''' <summary>Gets the property name used to notify.</summary>
  Private propertyName As String

  ''' <summary>Gets or sets the property value.</summary>
  Private m_value As TValue

  Private _comparer As EqualityComparer(Of TValue)
#End Region

#Region "Properties"

  ''' <summary>Gets or sets the property value.</summary>
  Public Property Value() As TValue
    Get
      Return m_value
    End Get

    Set(value As TValue)
      ' Uses the default equality comparer, so assigning an equal value raises nothing. For
      ' reference types without an Equals override this means reference equality.
      If Not _comparer.Equals(m_value, value) Then
        OnChanged(value)
      End If
    End Set
  End Property

#End Region

#Region "Constructor"

  ''' <summary>Creates an instance of ChangeNotifier(Of TValue).</summary>
  ''' <param name="expression">The expression that represents the property to notify.</param>
  ''' <param name="notifier">The action used to notify that the property has changed.</param>
  Public Sub New(expression As System.Linq.Expressions.Expression(Of Func(Of TValue)), notifier As Action(Of String))
    ' A Nothing default gives the type's default value, for example 0 or False for value types.
    Me.New(Nothing, expression, notifier)
  End Sub

  ''' <summary>Creates an instance of ChangeNotifier(Of TValue).</summary>
  ''' <param name="defaultValue">The default value of the property.</param>
  ''' <param name="expression">The expression that represents the property to notify.</param>
  ''' <param name="notifier">The action used to notify that the property has changed.</param>
  Public Sub New(defaultValue As TValue, expression As System.Linq.Expressions.Expression(Of Func(Of TValue)), notifier As Action(Of String))
    If expression Is Nothing Then
      Throw New ArgumentNullException("expression", "expression is nothing.")
    End If

    If notifier Is Nothing Then
      Throw New ArgumentNullException("notifier", "notifier is nothing.")
    End If
    
    Me.notifier = notifier
    ' The name is resolved once, here, and every later notification reuses it.
    Me.propertyName = GetPropertyNameFromExpression(expression)
    Me.m_value = defaultValue
    _comparer = EqualityComparer(Of TValue).Default()
  End Sub

#End Region

#Region "Methods"

  ''' <summary>Gets the name of the property represented by the expression.</summary>
  ''' <param name="expression">The expression that represents the property.</param>
  Protected Shared Function GetPropertyNameFromExpression(expression As System.Linq.Expressions.LambdaExpression) As String
    Return ExpressionUtils.GetPropertyNameFromExpression(expression)
  End Function

  ''' <summary>Calls the notifier function.</summary>
  ''' <param name="propertyName">The name of the property.</param>
  Protected Sub CallNotifier(propertyName As String)
    Me.notifier(propertyName)
  End Sub

  ''' <summary>
  ''' This does not compare values, so calling it directly always notifies, even when the value is
  ''' unchanged.
  ''' </summary>
  Public Overridable Sub OnChanged(newValue As TValue)
    Dim oldValue = m_value

    ' The value is stored before anything is raised, so Changed handlers and the notifier both
    ' read the new Value.
    m_value = newValue

    ' Changed handlers run before the notifier. If a handler throws, the value is already stored
    ' but the notifier is not called.
    RaiseEvent Changed(Me, New ChangeNotifierChangedEventArgs(Of TValue)(oldValue, newValue))

    CallNotifier(Me.propertyName)
  End Sub

#End Region

#Region "Cast operators"

  ''' <summary>
  ''' o is dereferenced, so converting a Nothing notifier throws.
  ''' </summary>
  Public Shared Widening Operator CType(o As ChangeNotifier(Of TValue)) As TValue
    Return o.Value
  End Operator

  ''' <summary>
  ''' This uses Object.Equals rather than _comparer. A Nothing notifier equals only a Nothing value,
  ''' which is always False when TValue is a value type.
  ''' </summary>
  Public Shared Operator =(notifier As ChangeNotifier(Of TValue), value As TValue) As Boolean
    If notifier Is Nothing Then
      Return value Is Nothing
    End If

    Return Object.Equals(notifier.Value, value)
  End Operator

  Public Shared Operator <>(notifier As ChangeNotifier(Of TValue), value As TValue) As Boolean
    Return Not notifier = value
  End Operator

#End Region

End Class
