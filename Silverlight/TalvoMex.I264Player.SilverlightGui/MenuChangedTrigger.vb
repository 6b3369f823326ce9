' Fires its actions when the shared MenuService.MenuChanged event reports a change, passing the
' MenuChangedEventArgs as the action parameter. When TriggerOnRelatedChangeOnly is true (the
' default), only changes whose Container or SourceObject equals the associated object get through.
' When it is false, every change fires. The handler is added on attach and removed on detach.
' Because the event is shared, a trigger that is never detached stays subscribed and is kept alive
' by it.
Imports System.Windows
Imports System.Windows.Interactivity

Public Class MenuChangedTrigger
    Inherits TriggerBase(Of DependencyObject)

#Region "TriggerOnRelationChangeOnly"
    Public Shared ReadOnly TriggerOnRelatedChangeOnlyProperty As DependencyProperty =
      DependencyProperty.Register("TriggerOnRelatedChangeOnly", GetType(Boolean), GetType(MenuChangedTrigger),
        New PropertyMetadata(True, AddressOf OnTriggerOnRelatedChangeOnlyChanged))
    Private Shared Sub OnTriggerOnRelatedChangeOnlyChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim ctl = DirectCast(o, MenuChangedTrigger)
        If ctl IsNot Nothing Then
            ctl.OnTriggerOnRelatedChangeOnlyChanged(CBool(e.OldValue), CBool(e.NewValue))
        End If
    End Sub

    ''' <summary>
    ''' Empty hook that subclasses can override to react when the filter switch changes.
    ''' </summary>
    Protected Overridable Sub OnTriggerOnRelatedChangeOnlyChanged(oldValue As Boolean, newValue As Boolean)
    End Sub

    Public Property TriggerOnRelatedChangeOnly() As Boolean
        Get
            Return CBool(GetValue(TriggerOnRelatedChangeOnlyProperty))
        End Get

        Set(value As Boolean)
            SetValue(TriggerOnRelatedChangeOnlyProperty, value)
        End Set
    End Property
#End Region


    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        AddHandler MenuService.MenuChanged, AddressOf OnMenuChanged
    End Sub

    Protected Overrides Sub OnDetaching()
        MyBase.OnDetaching()
        RemoveHandler MenuService.MenuChanged, AddressOf OnMenuChanged
    End Sub

    ''' <summary>
    ''' Overridable filter. Subclasses can replace the relevance rule used by OnMenuChanged.
    ''' </summary>
    Protected Overridable Function ShouldFireTrigger(e As MenuChangedEventArgs) As Boolean
        If Not TriggerOnRelatedChangeOnly Then
            Return True
        End If

        ' The change is skipped only when neither the container nor the source is the associated
        ' object.
        If Not Object.Equals(e.Container, AssociatedObject) AndAlso
          Not Object.Equals(e.SourceObject, AssociatedObject) Then
            Return False
        End If
        Return True
    End Function

    Private Sub OnMenuChanged(sender As Object, e As MenuChangedEventArgs)
        If ShouldFireTrigger(e) Then
            InvokeActions(e)
        End If
    End Sub
End Class
