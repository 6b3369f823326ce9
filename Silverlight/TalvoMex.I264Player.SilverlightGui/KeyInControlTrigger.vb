' Wraps an Expression KeyTrigger so that actions fire only for key events that originate on the
' attached element itself, not ones bubbled up from its children. Key, Modifiers and FiredOn are
' dependency properties whose change callbacks copy each new value into the inner trigger. The
' inner trigger is attached to the same element in OnAttached and detached before the base detach.
' Its single action is a DelegatedTriggerAction that calls OnFired, which applies the origin
' filter and then invokes this trigger's own actions.
Imports System.Windows.Interactivity
Imports Microsoft.Expression.Interactivity.Input
Imports System.Windows
Imports System.Windows.Input

Public Class KeyInControlTrigger
    Inherits TriggerBase(Of UIElement)

    ''' <summary>
    ''' One inner trigger per instance. It does the actual key listening and matching.
    ''' </summary>
    Private _innerTrigger As New KeyTrigger

    ''' <summary>
    ''' The delegating action is added at construction, so it is already in place when the inner
    ''' trigger is attached.
    ''' </summary>
    Public Sub New()
        _innerTrigger.Actions.Add(New DelegatedTriggerAction(AddressOf OnFired))
    End Sub

#Region "Key"
    ''' <summary>
    ''' Change callbacks run only when the value actually changes. While Key is left at its default,
    ''' the inner trigger keeps its own default Key.
    ''' </summary>
    Public Shared ReadOnly KeyProperty As DependencyProperty =
      DependencyProperty.Register("Key", GetType(Key), GetType(KeyInControlTrigger),
        New PropertyMetadata(Key.None, AddressOf OnKeyChanged))
    Private Shared Sub OnKeyChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim ctl = DirectCast(o, KeyInControlTrigger)
        If ctl IsNot Nothing Then
            ctl.OnKeyChanged(CType(e.OldValue, Key), CType(e.NewValue, Key))
        End If
    End Sub

    Protected Overridable Sub OnKeyChanged(oldValue As Key, newValue As Key)
        _innerTrigger.Key = newValue
    End Sub

    Public Property Key() As Key
        Get
            Return CType(GetValue(KeyProperty), Key)
        End Get

        Set(value As Key)
            SetValue(KeyProperty, value)
        End Set
    End Property
#End Region

#Region "Modifiers"
    ''' <summary>
    ''' As with Key, the inner trigger sees a value only after Modifiers has been set to something
    ''' other than the default.
    ''' </summary>
    Public Shared ReadOnly ModifiersProperty As DependencyProperty =
      DependencyProperty.Register("Modifiers", GetType(ModifierKeys), GetType(KeyInControlTrigger),
        New PropertyMetadata(ModifierKeys.None, AddressOf OnModifiersChanged))
    Private Shared Sub OnModifiersChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim ctl = DirectCast(o, KeyInControlTrigger)
        If ctl IsNot Nothing Then
            ctl.OnModifiersChanged(CType(e.OldValue, ModifierKeys), CType(e.NewValue, ModifierKeys))
        End If
    End Sub

    Protected Overridable Sub OnModifiersChanged(oldValue As ModifierKeys, newValue As ModifierKeys)
        _innerTrigger.Modifiers = newValue
    End Sub

    Public Property Modifiers() As ModifierKeys
        Get
            Return CType(GetValue(ModifiersProperty), ModifierKeys)
        End Get

        Set(value As ModifierKeys)
            SetValue(ModifiersProperty, value)
        End Set
    End Property
#End Region

#Region "FiredOn"
    ''' <summary>
    ''' The default is KeyDown. Setting the property switches the inner trigger between down and up
    ''' events.
    ''' </summary>
    Public Shared ReadOnly FiredOnProperty As DependencyProperty =
      DependencyProperty.Register("FiredOn", GetType(KeyTriggerFiredOn), GetType(KeyInControlTrigger),
        New PropertyMetadata(KeyTriggerFiredOn.KeyDown, AddressOf OnFiredOnChanged))
    Private Shared Sub OnFiredOnChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim ctl = DirectCast(o, KeyInControlTrigger)
        If ctl IsNot Nothing Then
            ctl.OnFiredOnChanged(CType(e.OldValue, KeyTriggerFiredOn), CType(e.NewValue, KeyTriggerFiredOn))
        End If
    End Sub

    Protected Overridable Sub OnFiredOnChanged(oldValue As KeyTriggerFiredOn, newValue As KeyTriggerFiredOn)
        _innerTrigger.FiredOn = newValue
    End Sub


    Public Property FiredOn() As KeyTriggerFiredOn
        Get
            Return CType(GetValue(FiredOnProperty), KeyTriggerFiredOn)
        End Get

        Set(value As KeyTriggerFiredOn)
            SetValue(FiredOnProperty, value)
        End Set
    End Property
#End Region

    Private Sub OnFired(e As System.Windows.Input.KeyEventArgs)
        ' For example, with this trigger on a Grid, a key pressed in a TextBox inside it has the
        ' TextBox as OriginalSource, so no actions run.
        If e.OriginalSource Is AssociatedObject Then
            ' The KeyEventArgs are passed on as the parameter to the actions.
            MyBase.InvokeActions(e)
        End If
    End Sub

    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        _innerTrigger.Attach(AssociatedObject)
    End Sub

    Protected Overrides Sub OnDetaching()
        ' The inner trigger is detached before the base clears AssociatedObject.
        _innerTrigger.Detach()
        MyBase.OnDetaching()
    End Sub
End Class
