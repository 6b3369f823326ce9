' Whenever the attached ListBox's selection changes, this deselects every previously selected item
' that is not among the newly added ones, so only the latest selection stays. The handler is
' hooked in OnAttached and unhooked in OnDetaching. Items with a generated ListBoxItem are cleared
' through IsSelected; items without one are removed from SelectedItems directly.
Imports System.Windows.Interactivity
Imports System.Windows.Controls

Namespace Behaviors
Public Class ListBoxClearOldSelectionOnSelectBehavior
    Inherits Behavior(Of ListBox)

    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        AddHandler AssociatedObject.SelectionChanged, AddressOf OnSelectionChanged
    End Sub

    Protected Overrides Sub OnDetaching()
        MyBase.OnDetaching()
        RemoveHandler AssociatedObject.SelectionChanged, AddressOf OnSelectionChanged
    End Sub

    Private Sub OnSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim listBox = DirectCast(sender, ListBox)
        ' The loop works on a copy because setting IsSelected or removing items changes
        ' SelectedItems while it is being walked.
        For Each item In New List(Of Object)(listBox.SelectedItems.Cast(Of Object)())
            Dim container = TryCast(listBox.ItemContainerGenerator.ContainerFromItem(item), ListBoxItem)
            If container IsNot Nothing Then
                container.IsSelected = e.AddedItems.Contains(item)
            ElseIf Not e.AddedItems.Contains(item) Then
                listBox.SelectedItems.Remove(item)
            End If
        Next
    End Sub
End Class
End Namespace
