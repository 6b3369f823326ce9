' Fires a trigger's actions when a named property on the attached object changes, subject to a
' chain of filters. PropertyChangedTrigger points a PropertyChangeNotifier at PropertyPath on its
' AssociatedObject. On each change it packs the source, path, resolved DependencyProperty and old
' and new values into a PropertyChangedTriggerParameter. It runs EvaluateFilters on that parameter
' and invokes its actions with it only when the result is True. ValueMatchFilter is one filter: it
' compares the old or new value to a configured Value. The notifier is re-pointed on attach and
' whenever PropertyPath is set, and cleared on detach.
Imports System.Windows.Interactivity
Imports System.Windows
Imports System.Reflection

Public Module PropertyChangedFilterExtensions
    ''' <summary>
    ''' Filters run in collection order, and the first Accept or Deny decides; any other result
    ''' passes to the next filter. If none decides, only a DefaultFilterResult of Deny yields False.
    ''' Example: results Neutral, Deny, Accept return False at the second filter. An empty
    ''' collection with the default Accept returns True.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function EvaluateFilters(ByVal [Me] As IPropertyChangedFilterEvaluator, ByVal param As PropertyChangedTriggerParameter) As Boolean
        For Each Filter As IPropertyChangedFilter In [Me].Filters
            Select Case Filter.Filter(param)
                Case PropertyChangedTriggerFilterResult.Accept
                    Return True
                Case PropertyChangedTriggerFilterResult.Deny
                    Return False
                Case Else
            End Select
        Next
        Return [Me].DefaultFilterResult <> PropertyChangedTriggerFilterResult.Deny
    End Function
End Module

Public Class PropertyChangedTrigger
    Inherits TriggerBase(Of DependencyObject)
    Implements IPropertyChangedFilterEvaluator

    ''' <summary>
    ''' The notifier's PropertyChanged event is what fires this trigger.
    ''' </summary>
    Private WithEvents _notifier As New PropertyChangeNotifier()
    ''' <summary>
    ''' The DependencyProperty behind PropertyPath, found by reflection, or Nothing; it is only
    ''' carried into the parameter.
    ''' </summary>
    Private _property As DependencyProperty
    Private _propertyPath As String

    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        ' PropertyPath is often set before attachment, when UpdateNotifier could only disable, so
        ' the notifier is pointed at the now-known object here.
        UpdateNotifier()
    End Sub

    Protected Overrides Sub OnDetaching()
        MyBase.OnDetaching()
        DisableNotifier()
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal propertyPath As String)
        ' No object is attached yet, so this setter only records the path and leaves the notifier
        ' disabled until OnAttached.
        Me.PropertyPath = propertyPath
    End Sub

    Private Sub DisableNotifier()
        _property = Nothing
        _notifier.SetNotificationProperty(Nothing, Nothing)
    End Sub

    Private Sub UpdateNotifier()
        ' Without both an object and a path there is nothing to watch, so any previous
        ' subscription is dropped.
        If AssociatedObject Is Nothing OrElse String.IsNullOrEmpty(PropertyPath) Then
            DisableNotifier()
            Return
        End If
        Try
            'Try get DependencyProperty
            Dim field As FieldInfo = AssociatedObject.GetType().GetField(PropertyPath + "Property", BindingFlags.[Static] Or BindingFlags.Public)
            If field IsNot Nothing Then
                _property = TryCast(field.GetValue(Nothing), DependencyProperty)
            Else
                _property = Nothing
            End If

        Catch ex As Exception
            ' Any reflection failure only loses the DependencyProperty; watching still proceeds
            ' below because the notifier call is outside the Try.
            _property = Nothing
        End Try
        _notifier.SetNotificationProperty(AssociatedObject, PropertyPath)
    End Sub

    ''' <summary>
    ''' Accept by default, so a trigger without filters fires on every change.
    ''' </summary>
    Private _defaultFilterResult As PropertyChangedTriggerFilterResult = PropertyChangedTriggerFilterResult.Accept
    Property DefaultFilterResult() As PropertyChangedTriggerFilterResult Implements IPropertyChangedFilterEvaluator.DefaultFilterResult
        Get
            Return _defaultFilterResult
        End Get
        Set(ByVal value As PropertyChangedTriggerFilterResult)
            _defaultFilterResult = value
        End Set
    End Property

    ''' <summary>
    ''' Created once and never replaced, so markup adds filters to this instance.
    ''' </summary>
    Private _filters As New PropertyChangedFilterCollection()
    Public ReadOnly Property Filters As PropertyChangedFilterCollection Implements IPropertyChangedFilterEvaluator.Filters
        Get
            Return _filters
        End Get
    End Property

    Public Property PropertyPath() As String
        Get
            Return _propertyPath
        End Get
        Set(ByVal value As String)
            _propertyPath = value
            ' Changing the path re-points the notifier immediately when attached.
            UpdateNotifier()
        End Set
    End Property

    Private Sub _notifier_PropertyChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles _notifier.PropertyChanged

        ' The parameter records the values from the change event rather than re-reading the
        ' property, so filters and actions see exactly the change that fired.
        Dim param As New PropertyChangedTriggerParameter(AssociatedObject, PropertyPath, _property, e.OldValue, e.NewValue)
        If Me.EvaluateFilters(param) Then
            Me.InvokeActions(param)
        End If

    End Sub

End Class

''' <summary>
''' Snapshot of one change, handed both to each filter and, when accepted, to the trigger's actions
''' as their parameter.
''' </summary>
Public Class PropertyChangedTriggerParameter
    Private _source As Object
    Private _propertyPath As String

    Private _dependencyProperty As DependencyProperty

    Private _oldValue As Object

    Private _newValue As Object

    Public Sub New(ByVal source As Object, ByVal propertyPath As String, ByVal dependencyProperty As DependencyProperty, ByVal oldValue As Object, ByVal newValue As Object)
        MyBase.New()
        _source = source
        _propertyPath = propertyPath
        _dependencyProperty = dependencyProperty
        _oldValue = oldValue
        _newValue = newValue
    End Sub

    Public ReadOnly Property Source As Object
        Get
            Return _source
        End Get
    End Property

    Public ReadOnly Property PropertyPath As String
        Get
            Return _propertyPath
        End Get
    End Property

    Public ReadOnly Property DependencyProperty As DependencyProperty
        Get
            Return _dependencyProperty
        End Get
    End Property

    Public ReadOnly Property OldValue As Object
        Get
            Return _oldValue
        End Get
    End Property

    Public ReadOnly Property NewValue As Object
        Get
            Return _newValue
        End Get
    End Property

End Class

''' <summary>
''' Filter comparing one side of the change to Value. As dependency properties, its settings can be
''' bound. Defaults are Neutral on match and Deny on mismatch, so an unmatched value stops the chain
''' and a matched one defers to later filters or the default.
''' </summary>
Public Class ValueMatchFilter
    Inherits FrameworkElement
    Implements IPropertyChangedFilter

    Public Shared ReadOnly MatchOldValueProperty As DependencyProperty = DependencyProperty.Register("MatchOldValue", GetType(Boolean), GetType(ValueMatchFilter), New PropertyMetadata(False, New PropertyChangedCallback(AddressOf OnMatchOldValueChanged)))
    Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Object), GetType(ValueMatchFilter), New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnValueChanged)))
    Public Shared ReadOnly MatchResultProperty As DependencyProperty = DependencyProperty.Register("MatchResult", GetType(PropertyChangedTriggerFilterResult), GetType(ValueMatchFilter), New PropertyMetadata(PropertyChangedTriggerFilterResult.Neutral, New PropertyChangedCallback(AddressOf OnMatchResultChanged)))
    Public Shared ReadOnly UnmatchResultProperty As DependencyProperty = DependencyProperty.Register("UnmatchResult", GetType(PropertyChangedTriggerFilterResult), GetType(ValueMatchFilter), New PropertyMetadata(PropertyChangedTriggerFilterResult.Deny, New PropertyChangedCallback(AddressOf OnUnmatchResultChanged)))

    ''' <summary>
    ''' Each static callback casts the sender and forwards to an overridable instance hook; the
    ''' hooks are empty here and exist for subclasses.
    ''' </summary>
    Private Shared Sub OnUnmatchResultChanged(ByVal o As DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim obj As ValueMatchFilter = CType(o, ValueMatchFilter)
        If obj IsNot Nothing Then
            obj.OnUnmatchResultChanged(CInt(e.OldValue), CInt(e.NewValue))
        End If
    End Sub

    ''' <summary>
    ''' Provides a secondary handler for the UnmatchResult property changed event.
    ''' </summary>
    ''' <param name="oldValue">The old value.</param>
    ''' <param name="newValue">The new value.</param>
    Protected Overridable Sub OnUnmatchResultChanged(ByVal oldValue As PropertyChangedTriggerFilterResult, ByVal newValue As PropertyChangedTriggerFilterResult)

    End Sub

    ''' <summary>
    ''' Gets or sets the Filtering result as returned when the condition doesn't match.
    ''' </summary>
    Public Property UnmatchResult() As PropertyChangedTriggerFilterResult
        Get
            Return CInt(GetValue(UnmatchResultProperty))
        End Get
        Set(ByVal value As PropertyChangedTriggerFilterResult)
            SetValue(UnmatchResultProperty, value)
        End Set
    End Property

    Private Shared Sub OnMatchResultChanged(ByVal o As DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim obj As ValueMatchFilter = CType(o, ValueMatchFilter)
        If obj IsNot Nothing Then
            obj.OnMatchResultChanged(CInt(e.OldValue), CInt(e.NewValue))
        End If
    End Sub

    ''' <summary>
    ''' Provides a secondary handler for the MatchResult property changed event.
    ''' </summary>
    ''' <param name="oldValue">The old value.</param>
    ''' <param name="newValue">The new value.</param>
    Protected Overridable Sub OnMatchResultChanged(ByVal oldValue As PropertyChangedTriggerFilterResult, ByVal newValue As PropertyChangedTriggerFilterResult)

    End Sub

    ''' <summary>
    ''' Gets or sets the Filtering result as returned when the condition matches.
    ''' </summary>
    Public Property MatchResult() As PropertyChangedTriggerFilterResult
        Get
            Return CInt(GetValue(MatchResultProperty))
        End Get
        Set(ByVal value As PropertyChangedTriggerFilterResult)
            SetValue(MatchResultProperty, value)
        End Set
    End Property

    Private Shared Sub OnValueChanged(ByVal o As DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim obj As ValueMatchFilter = CType(o, ValueMatchFilter)
        If obj IsNot Nothing Then
            obj.OnValueChanged(e.OldValue, e.NewValue)
        End If
    End Sub

    ''' <summary>
    ''' Provides a secondary handler for the Value property changed event.
    ''' </summary>
    ''' <param name="oldValue">The old value.</param>
    ''' <param name="newValue">The new value.</param>
    Protected Overridable Sub OnValueChanged(ByVal oldValue As Object, ByVal newValue As Object)

    End Sub

    ''' <summary>
    ''' Gets or sets the value to compare to the event args.
    ''' </summary>
    Public Property Value() As Object
        Get
            Return (GetValue(ValueProperty))
        End Get
        Set(ByVal value As Object)
            SetValue(ValueProperty, value)
        End Set
    End Property

    Private Shared Sub OnMatchOldValueChanged(ByVal o As DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim obj As ValueMatchFilter = CType(o, ValueMatchFilter)
        If obj IsNot Nothing Then
            obj.OnMatchOldValueChanged(CBool(e.OldValue), CBool(e.NewValue))
        End If
    End Sub

    ''' <summary>
    ''' Provides a secondary handler for the MatchOldValue property changed event.
    ''' </summary>
    ''' <param name="oldValue">The old value.</param>
    ''' <param name="newValue">The new value.</param>
    Protected Overridable Sub OnMatchOldValueChanged(ByVal oldValue As Boolean, ByVal newValue As Boolean)

    End Sub

    ''' <summary>
    ''' Gets or sets a value indicating whether the old value will be matched against the value,
    ''' or the new value.
    ''' </summary>
    Public Property MatchOldValue() As Boolean
        Get
            Return CBool(GetValue(MatchOldValueProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(MatchOldValueProperty, value)
        End Set
    End Property

    Public Function Filter(ByVal e As PropertyChangedTriggerParameter) As PropertyChangedTriggerFilterResult Implements IPropertyChangedFilter.Filter
        ' MatchOldValue picks which side of the change is compared: old when True, new otherwise.
        Dim evalValue As Object = If(MatchOldValue, e.OldValue, e.NewValue)

        Dim realValue As Object = Me.Value
        ' Markup usually supplies Value as a string, so it is converted to a primitive type of the
        ' compared value with invariant culture. For example, a Boolean change to True against
        ' "True" converts to True and matches. Enums and strings are not primitive and are
        ' compared as they are. A string that cannot convert throws out of Filter.
        If evalValue IsNot Nothing AndAlso evalValue.GetType().IsPrimitive AndAlso TypeOf realValue Is String Then
            realValue = Convert.ChangeType(realValue, evalValue.GetType(), System.Globalization.CultureInfo.InvariantCulture)
        End If

        ' Object.Equals also treats two Nothing values as equal, so an unset Value matches a
        ' change to or from Nothing.
        If Object.Equals(evalValue, realValue) Then
            Return MatchResult
        Else
            Return UnmatchResult
        End If
    End Function

End Class
