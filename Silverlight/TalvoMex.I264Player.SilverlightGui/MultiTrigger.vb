' Fires its own actions whenever any of a set of child triggers fires. The children sit in the
' Interaction triggers collection of the MultiTrigger itself, which is attached to and detached
' from this trigger's AssociatedObject together with this trigger. Each child added to that
' collection gets a private FireTriggerAction that forwards its invocation to InvokeActions here.
' A snapshot list tracks the hooked children so they can be unhooked when the collection is reset.
Imports System.Windows
Imports System.Windows.Interactivity
Imports System.Collections.Specialized

Public Class MultiTrigger
    Inherits TriggerBase(Of DependencyObject)

    Private WithEvents _triggers As TriggerCollection
    ''' <summary>
    ''' Needed because a Reset notification carries no OldItems, so the previously hooked children
    ''' must be remembered here.
    ''' </summary>
    Private _triggerCollectionSnapshot As New List(Of TriggerBase)

    Public Sub New()
        _triggers = System.Windows.Interactivity.Interaction.GetTriggers(Me)
        ' GetTriggers returns the collection attached to this trigger. Detaching it lets
        ' OnAttached attach it to the element this MultiTrigger is attached to.
        _triggers.Detach()
    End Sub

    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        _triggers.Attach(AssociatedObject)
    End Sub

    Protected Overrides Sub OnDetaching()
        ' Children are detached before the base detach, while AssociatedObject is still available.
        _triggers.Detach()
        MyBase.OnDetaching()
    End Sub

    Private Sub OnTriggerRemoved(ByVal item As TriggerBase)
        ' Removes only the forwarding action that belongs to this MultiTrigger, leaving the
        ' child's other actions in place.
        Dim action As FireTriggerAction = item.Actions.OfType(Of FireTriggerAction)().FirstOrDefault(Function(a) a.Parent Is Me)
        If action IsNot Nothing Then
            item.Actions.Remove(action)
        End If
        _triggerCollectionSnapshot.Remove(item)
    End Sub

    Private Sub OnTriggerAdded(ByVal item As TriggerBase)
        item.Actions.Add(New FireTriggerAction(Me))
        _triggerCollectionSnapshot.Add(item)
    End Sub

    Private Sub _triggers_CollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs) Handles _triggers.CollectionChanged
        If e.Action = NotifyCollectionChangedAction.Reset Then
            ' Iterates a copy because OnTriggerRemoved removes entries from the snapshot being
            ' walked.
            For Each item As TriggerBase In New List(Of TriggerBase)(_triggerCollectionSnapshot)
                OnTriggerRemoved(item)
            Next
            For Each item As TriggerBase In _triggers
                OnTriggerAdded(item)
            Next
        Else
            If e.OldItems IsNot Nothing Then
                For Each item As TriggerBase In e.OldItems
                    OnTriggerRemoved(item)
                Next
            End If
            If e.NewItems IsNot Nothing Then
                For Each item As TriggerBase In e.NewItems
                    OnTriggerAdded(item)
                Next
            End If
        End If
    End Sub

    Private Class FireTriggerAction
        Inherits TriggerAction(Of DependencyObject)

        Private _parent As MultiTrigger

        Public Sub New(ByVal parent As MultiTrigger)
            If parent Is Nothing Then
                Throw New ArgumentNullException("parent", "parent is nothing.")
            End If
            _parent = parent
        End Sub

        Protected Overrides Sub Invoke(ByVal parameter As Object)
            _parent.InvokeActions(parameter)
        End Sub

        Public ReadOnly Property Parent() As MultiTrigger
            Get
                Return _parent
            End Get
        End Property
    End Class

End Class
