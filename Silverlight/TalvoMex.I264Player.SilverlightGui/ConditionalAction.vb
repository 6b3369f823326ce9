' Compares two bound operands when its trigger fires and runs either MatchActions or
' NotMatchActions. Operand2 is first converted to Operand1's runtime type, both strings are
' optionally trimmed, and Comparer(Of Object).Default yields a sign that is tested against
' Condition. The two action lists belong to private DummyTrigger instances. These are added to the
' element's Interaction triggers on attach and removed on detach, each through a deferred
' dispatcher call. Each Invoke fires exactly one of the two triggers unless the conversion or the
' comparison throws.
Imports System.Windows.Interactivity
Imports System.Windows
Imports System.Diagnostics
Imports System.ComponentModel

Public Class ConditionalAction
    Inherits TriggerAction(Of FrameworkElement)

    ''' <summary>
    ''' Operand1 and Operand2 accept any object and start unset. Condition defaults to Equals, and
    ''' TrimTextWhenCompare defaults to False.
    ''' </summary>
    Public Shared ReadOnly Operand1Property As DependencyProperty = DependencyProperty.Register("Operand1", GetType(Object), GetType(ConditionalAction), New PropertyMetadata(DependencyProperty.UnsetValue, New PropertyChangedCallback(AddressOf OnOperand1Changed)))
    Public Shared ReadOnly Operand2Property As DependencyProperty = DependencyProperty.Register("Operand2", GetType(Object), GetType(ConditionalAction), New PropertyMetadata(DependencyProperty.UnsetValue, New PropertyChangedCallback(AddressOf OnOperand2Changed)))
    Public Shared ReadOnly ConditionProperty As DependencyProperty = DependencyProperty.Register("Condition", GetType(Condition), GetType(ConditionalAction), New PropertyMetadata(Condition.Equals, New PropertyChangedCallback(AddressOf OnConditionChanged)))
    Public Shared ReadOnly TrimTextWhenCompareProperty As DependencyProperty = DependencyProperty.Register("TrimTextWhenCompare", GetType(Boolean), GetType(ConditionalAction), New PropertyMetadata(False, New PropertyChangedCallback(AddressOf OnTrimTextWhenCompareChanged)))


    ''' <summary>
    ''' Like the other three callbacks, this one only forwards to an overridable hook that does
    ''' nothing here. Values are read only inside Invoke.
    ''' </summary>
    Private Shared Sub OnTrimTextWhenCompareChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim c As ConditionalAction = DirectCast(o, ConditionalAction)
        If c IsNot Nothing Then
            c.OnTrimTextWhenCompareChanged(CType(e.OldValue, Boolean), CType(e.NewValue, Boolean))
        End If
    End Sub
    Protected Overridable Sub OnTrimTextWhenCompareChanged(ByVal oldValue As Boolean, ByVal newValue As Boolean)
    End Sub

    Public Property TrimTextWhenCompare() As Boolean
        Get
            Return GetValue(TrimTextWhenCompareProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(TrimTextWhenCompareProperty, value)
        End Set
    End Property

    Private Shared Sub OnConditionChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim c As ConditionalAction = DirectCast(o, ConditionalAction)
        If c IsNot Nothing Then
            c.OnConditionChanged(CType(e.OldValue, Condition), CType(e.NewValue, Condition))
        End If
    End Sub

    Protected Overridable Sub OnConditionChanged(ByVal oldValue As Condition, ByVal newValue As Condition)
    End Sub

    Public Property Condition() As Condition
        Get
            Return GetValue(ConditionProperty)
        End Get
        Set(ByVal value As Condition)
            SetValue(ConditionProperty, value)
        End Set
    End Property

    Private Shared Sub OnOperand2Changed(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim c As ConditionalAction = DirectCast(o, ConditionalAction)
        If c IsNot Nothing Then
            c.OnOperand2Changed(e.OldValue, e.NewValue)
        End If
    End Sub

    Protected Overridable Sub OnOperand2Changed(ByVal oldValue As Object, ByVal newValue As Object)
    End Sub

    Public Property Operand2() As Object
        Get
            Return GetValue(Operand2Property)
        End Get
        Set(ByVal value As Object)
            SetValue(Operand2Property, value)
        End Set
    End Property

    Private Shared Sub OnOperand1Changed(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim c As ConditionalAction = DirectCast(o, ConditionalAction)
        If c IsNot Nothing Then
            c.OnOperand1Changed(e.OldValue, e.NewValue)
        End If
    End Sub

    Protected Overridable Sub OnOperand1Changed(ByVal oldValue As Object, ByVal newValue As Object)
    End Sub

    Public Property Operand1() As Object
        Get
            Return GetValue(Operand1Property)
        End Get
        Set(ByVal value As Object)
            SetValue(Operand1Property, value)
        End Set
    End Property


    ''' <summary>
    ''' These triggers are not attached directly. Instead they are inserted into the element's own
    ''' triggers collection in OnAttached.
    ''' </summary>
    Private _matchTrigger As New DummyTrigger
    Private _notMatchTrigger As New DummyTrigger

    Public ReadOnly Property MatchActions() As TriggerActionCollection
        Get
            Return _matchTrigger.Actions
        End Get
    End Property

    Public ReadOnly Property NotMatchActions() As TriggerActionCollection
        Get
            Return _notMatchTrigger.Actions
        End Get
    End Property

    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        ' The collection is fetched now and captured by the lambda. The add happens on a later
        ' dispatcher pass, not during this call.
        Dim triggers = Interaction.GetTriggers(AssociatedObject)
        Me.Dispatcher.BeginInvoke(
            Sub()
                triggers.Add(_matchTrigger)
                triggers.Add(_notMatchTrigger)
            End Sub)
    End Sub

    Protected Overrides Sub OnDetaching()
        MyBase.OnDetaching()
        ' The collection is captured before the deferral, so the removal targets the same
        ' collection the triggers were added to.
        Dim triggers = Interaction.GetTriggers(AssociatedObject)
        Me.Dispatcher.BeginInvoke(
            Sub()
                triggers.Remove(_matchTrigger)
                triggers.Remove(_notMatchTrigger)
            End Sub)
    End Sub

    Protected Overrides Sub Invoke(ByVal parameter As Object)
        Dim isMatch = False
        ' This is only a debug assertion; a null Operand1 still goes on to the comparison.
        Debug.Assert(Me.Operand1 IsNot Nothing)

        Dim o1 = Me.Operand1
        Dim o2 = Me.Operand2
        ' When Operand1 is null, Operand2 is compared without conversion or trimming.
        If o1 IsNot Nothing Then
            If o2 IsNot Nothing Then
                ' The conversion uses the current culture, so Operand1 = 5 and Operand2 = "7"
                ' compare as the integers 5 and 7. Text that cannot be converted makes ChangeType
                ' throw out of Invoke, and then neither list runs.
                o2 = Convert.ChangeType(o2, o1.GetType, Globalization.CultureInfo.CurrentCulture)
            End If
            ' Trimming applies only when Operand1 is a string, and by this point a non-null
            ' Operand2 has already been converted to a string.
            If TypeOf (o1) Is String AndAlso TrimTextWhenCompare Then
                o1 = CStr(o1).Trim
                If o2 IsNot Nothing Then
                    o2 = CStr(o2).Trim()
                End If
            End If
        End If

        ' Comparer(Of Object).Default treats null as smaller than any value and two nulls as
        ' equal. It throws ArgumentException when it cannot compare the values through
        ' IComparable.
        Dim compare = (Comparer(Of Object).Default.Compare(o1, o2))

        ' For 5 against 7 the sign is negative, so only LessThan and LessThanOrEquals match. A
        ' Condition other than the five named here never matches and leads to NotMatchActions.
        If compare < 0 Then
            isMatch = Me.Condition = Condition.LessThan OrElse Me.Condition = Condition.LessThanOrEquals
        ElseIf compare = 0 Then
            isMatch = Me.Condition = Condition.LessThanOrEquals OrElse Me.Condition = Condition.Equals OrElse Me.Condition = Condition.GreaterThanOrEquals
        Else
            isMatch = Me.Condition = Condition.GreaterThanOrEquals OrElse Me.Condition = Condition.GreaterThan
        End If
        If isMatch Then
            _matchTrigger.Fire()
        Else
            _notMatchTrigger.Fire()
        End If
    End Sub
End Class
