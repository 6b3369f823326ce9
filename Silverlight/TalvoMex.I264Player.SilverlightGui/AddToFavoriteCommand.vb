' Command that adds its bound Item, a MovieItem held in a dependency property, to the shared
' FavoritePlayItems collection. Changing Item raises CanExecuteChanged, so controls bound to the
' command query CanExecute again, and CanExecute is true only while Item is set. The command
' parameter is ignored by both CanExecute and Execute.
Imports System.Windows
Imports System.Windows.Input
Imports TalvoMex.I264Player.SilverlightGui.Data

Public Class AddToFavoriteCommand
    Inherits DependencyObject
    Implements ICommand

    Public Shared ReadOnly ItemProperty As DependencyProperty =
    DependencyProperty.Register("Item",
    GetType(MovieItem),
    GetType(AddToFavoriteCommand),
    New PropertyMetadata(DependencyProperty.UnsetValue, _
    AddressOf OnItemChanged))

    Public Property Item() As MovieItem
        Get
            Return GetValue(ItemProperty)
        End Get
        Set(ByVal value As MovieItem)
            SetValue(ItemProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Static callback from the property metadata; it passes the old and new values to the
    ''' overridable instance handler so derived classes can react too.
    ''' </summary>
    Private Shared Sub OnItemChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim command As AddToFavoriteCommand = DirectCast(o, AddToFavoriteCommand)
        If command IsNot Nothing Then
            command.OnItemChanged(DirectCast(e.OldValue, MovieItem), DirectCast(e.NewValue, MovieItem))
        End If
    End Sub

    Protected Overridable Sub OnItemChanged(oldValue As MovieItem, newValue As MovieItem)
        RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
    End Sub

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return (Item IsNot Nothing)
    End Function

    Public Event CanExecuteChanged(sender As Object, e As System.EventArgs) Implements ICommand.CanExecuteChanged

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        ' The collection skips a movie that is already present, so executing twice adds one entry.
        FavoritePlayItems.Instance.Add(Item)
    End Sub
End Class
