' Changes a property on a target element by delegating to a private ChangePropertyAction; the
' target is found by searching upward through the visual tree from the associated object.
' PropertyName, Duration and Ease are copied into the inner action as each one changes, while
' Value is copied on every Invoke. Invoke attaches a private trigger that holds the inner action
' to the resolved target, fires it, then detaches it, so the inner action runs with that target as
' its associated object. The resolved target is cached until TargetName changes or the action
' detaches.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports Microsoft.Expression.Interactivity.Core
Imports System.Windows.Interactivity

Public Class ChangePropertyActionEx
    Inherits TriggerAction(Of FrameworkElement)
    ''' <summary>
    ''' Created in the constructor, which runs before any property callback on this instance, so the
    ''' change handlers below can write to it.
    ''' </summary>
    Private _innerAction As ChangePropertyAction

    ''' <summary>
    ''' Holds only _innerAction, added in the constructor, and is attached to a target just for the
    ''' span of one Invoke.
    ''' </summary>
    Private _trigger As DummyTrigger = New DummyTrigger()
    ''' <summary>
    ''' Nothing means "not resolved yet"; Invoke fills it and keeps it across firings.
    ''' </summary>
    Private _cachedTarget As DependencyObject

    Public Shared ReadOnly PropertyNameProperty As DependencyProperty

    Shared Sub New()
        PropertyNameProperty = DependencyProperty.Register("PropertyName", GetType(String), GetType(ChangePropertyActionEx), New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnPropertyNameChanged))
        EaseProperty = DependencyProperty.Register("Ease", GetType(IEasingFunction), GetType(ChangePropertyActionEx), New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnEaseChanged))
        DurationProperty = DependencyProperty.Register("Duration", GetType(Duration), GetType(ChangePropertyActionEx), New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnDurationChanged))
        TargetNameProperty = DependencyProperty.Register("TargetName", GetType(String), GetType(ChangePropertyActionEx), New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnTargetNameChanged))
        ValueProperty = DependencyProperty.Register("Value", GetType(Object), GetType(ChangePropertyActionEx), New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnValueChanged))
    End Sub

    Public Shared ReadOnly ValueProperty As DependencyProperty
    Private Shared Sub OnValueChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim w As ChangePropertyActionEx = DirectCast(o, ChangePropertyActionEx)

        If w IsNot Nothing Then
            w.OnValueChanged(e.OldValue, e.NewValue)
        End If
    End Sub

    Protected Overridable Sub OnValueChanged(oldValue As Object, newValue As Object)
    End Sub

    Public Property Value() As Object
        Get
            Return GetValue(ValueProperty)
        End Get
        Set(value As Object)
            SetValue(ValueProperty, value)
        End Set
    End Property

    Public Shared ReadOnly TargetNameProperty As DependencyProperty

    Private Shared Sub OnTargetNameChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim w As ChangePropertyActionEx = DirectCast(o, ChangePropertyActionEx)

        If w IsNot Nothing Then
            w.OnTargetNameChanged(CStr(e.OldValue), CStr(e.NewValue))
        End If
    End Sub

    Protected Overridable Sub OnTargetNameChanged(oldValue As String, newValue As String)
        ' Drops the cached target so the next Invoke resolves the new name. The lookup itself is
        ' deferred to Invoke.
        _cachedTarget = Nothing
    End Sub

    Public Property TargetName() As String
        Get
            Return CStr(GetValue(TargetNameProperty))
        End Get
        Set
            SetValue(TargetNameProperty, value)
        End Set
    End Property

    Public Shared ReadOnly DurationProperty As DependencyProperty

    Private Shared Sub OnDurationChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim w As ChangePropertyActionEx = DirectCast(o, ChangePropertyActionEx)

        If w IsNot Nothing Then
            w.OnDurationChanged(DirectCast(e.OldValue, Duration), DirectCast(e.NewValue, Duration))
        End If
    End Sub

    Protected Overridable Sub OnDurationChanged(oldValue As Duration, newValue As Duration)
        ' Forwarded at change time, so the inner action already carries the duration when Invoke
        ' fires it.
        _innerAction.Duration = newValue
    End Sub

    Public Property Duration() As Duration
        Get
            Return DirectCast(GetValue(DurationProperty), Duration)
        End Get
        Set
            SetValue(DurationProperty, value)
        End Set
    End Property

    Public Shared ReadOnly EaseProperty As DependencyProperty

    Private Shared Sub OnEaseChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim w As ChangePropertyActionEx = DirectCast(o, ChangePropertyActionEx)

        If w IsNot Nothing Then
            w.OnEaseChanged(DirectCast(e.OldValue, IEasingFunction), DirectCast(e.NewValue, IEasingFunction))
        End If
    End Sub

    Protected Overridable Sub OnEaseChanged(oldValue As IEasingFunction, newValue As IEasingFunction)
        ' Forwarded at change time, so the inner action already carries the easing function when
        ' Invoke fires it.
        _innerAction.Ease = newValue
    End Sub

    Public Property Ease() As IEasingFunction
        Get
            Return DirectCast(GetValue(EaseProperty), IEasingFunction)
        End Get
        Set
            SetValue(EaseProperty, value)
        End Set
    End Property

    Private Shared Sub OnPropertyNameChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim w As ChangePropertyActionEx = DirectCast(o, ChangePropertyActionEx)

        If w IsNot Nothing Then
            w.OnPropertyNameChanged(CStr(e.OldValue), CStr(e.NewValue))
        End If
    End Sub

    Protected Overridable Sub OnPropertyNameChanged(oldValue As String, newValue As String)
        ' Forwarded at change time, so the inner action already knows which property to change
        ' when Invoke fires it.
        _innerAction.PropertyName = newValue
    End Sub

    Public Property PropertyName() As String
        Get
            Return CStr(GetValue(PropertyNameProperty))
        End Get
        Set
            SetValue(PropertyNameProperty, value)
        End Set
    End Property

    Protected Overrides Sub Invoke(parameter As Object)
        If _cachedTarget Is Nothing Then
            If String.IsNullOrEmpty(TargetName) Then
                ' With no TargetName, the property is changed on this action's own associated
                ' object.
                _cachedTarget = AssociatedObject
            Else
                Dim obj As DependencyObject = AssociatedObject

                ' Climbs from the associated object through its visual parents, calling FindName
                ' on each FrameworkElement, and stops at the first result that is a
                ' DependencyObject. A found object of any other type counts as not found and the
                ' climb continues.
                While obj IsNot Nothing
                    If TypeOf obj Is FrameworkElement Then
                        _cachedTarget = TryCast(DirectCast(obj, FrameworkElement).FindName(TargetName), DependencyObject)

                        If _cachedTarget IsNot Nothing Then
                            Exit While
                        End If
                    End If

                    obj = VisualTreeHelper.GetParent(obj)
                End While
            End If

            If _cachedTarget Is Nothing Then
                ' Reached when the climb passes the visual root without a match. Nothing is
                ' cached, so the next Invoke searches again.
                Throw New InvalidOperationException("Can't find target.")
            End If
        End If

        ' Value has no forwarding change callback, so it is copied here on each firing.
        _innerAction.Value = Value
        ' Attaching makes the resolved target the associated object of the private trigger and,
        ' through it, of the inner action.
        _trigger.Attach(_cachedTarget)
        Try
            _trigger.Fire(parameter)
        Finally
            ' Detaching in Finally frees the trigger even when the property change throws, so the
            ' next Invoke can attach it again, possibly to another target.
            _trigger.Detach()
        End Try
    End Sub

    Protected Overrides Sub OnDetaching()
        ' Forgets the target so an action reattached elsewhere resolves its target again.
        _cachedTarget = Nothing
        MyBase.OnDetaching()
    End Sub

    Public Sub New()
        _innerAction = New ChangePropertyAction()
        _trigger.Actions.Add(_innerAction)
    End Sub
End Class
