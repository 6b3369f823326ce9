' Adds one ready-made playlist item, supplied through the bindable Item property, using the add
' logic inherited from AddPlayListItemActionBase. GetItems wraps Item in a one-element sequence.
Imports System.Windows
Imports TalvoMex.I264Player.SilverlightGui.PlayListServices
Namespace Interactivity.PlayListServices
Public Class AddCreatedPlayListItemAction
    Inherits AddPlayListItemActionBase

    Public Shared ReadOnly ItemProperty As DependencyProperty = DependencyProperty.Register(
        "Item",
        GetType(IPlayListItem),
        GetType(AddCreatedPlayListItemAction),
        New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnItemChanged))

    ''' <summary>
    ''' Routes dependency-property changes to the instance hook below, which subclasses can
    ''' override.
    ''' </summary>
    Private Shared Sub OnItemChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim bh As AddCreatedPlayListItemAction = DirectCast(o, AddCreatedPlayListItemAction)
        If bh IsNot Nothing Then
            bh.OnItemChanged(DirectCast(e.OldValue, IPlayListItem), DirectCast(e.NewValue, IPlayListItem))
        End If
    End Sub

    Protected Overridable Sub OnItemChanged(ByVal oldValue As IPlayListItem, ByVal newValue As IPlayListItem)
    End Sub


    Public Property Item() As IPlayListItem
        Get
            Return GetValue(ItemProperty)
        End Get
        Set(ByVal value As IPlayListItem)
            SetValue(ItemProperty, value)
        End Set
    End Property

    Protected Overrides Function GetItems(ByVal parameter As Object) As System.Collections.Generic.IEnumerable(Of IPlayListItem)
        ' Item must be set before the action fires. Outside debug builds a missing Item is not
        ' rejected: it is returned as a one-element sequence holding Nothing.
        Debug.Assert(Item IsNot Nothing)
        Return {Item}
    End Function
End Class
End Namespace
