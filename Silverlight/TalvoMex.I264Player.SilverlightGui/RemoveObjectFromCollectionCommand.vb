' ICommand that removes the bound ObjectToRemove from the bound Collection list, taking both from
' dependency properties rather than the command parameter. Changing either property raises
' CanExecuteChanged so command sources re-query CanExecute. Execute checks the same condition
' again and throws rather than doing nothing.
Imports System.Collections
Imports System.Windows

Public Class RemoveObjectFromCollectionCommand
    Inherits DependencyObject
    Implements System.Windows.Input.ICommand

    Public Shared ReadOnly CollectionProperty As DependencyProperty = DependencyProperty.Register("Collection", GetType(IList), GetType(RemoveObjectFromCollectionCommand), New PropertyMetadata(DependencyProperty.UnsetValue, New PropertyChangedCallback(AddressOf OnCollectionChanged)))
    Public Shared ReadOnly ObjectToRemoveProperty As DependencyProperty = DependencyProperty.Register("ObjectToRemove", GetType(Object), GetType(RemoveObjectFromCollectionCommand), New PropertyMetadata(DependencyProperty.UnsetValue, New PropertyChangedCallback(AddressOf OnObjectToRemoveChanged)))

    Public Event CanExecuteChanged As EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged

    Private Shared Sub OnObjectToRemoveChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim obj As RemoveObjectFromCollectionCommand = CType(o, RemoveObjectFromCollectionCommand)
        If obj IsNot Nothing Then
            obj.OnObjectToRemoveChanged(e.OldValue, e.NewValue)
        End If
    End Sub

    ''' <summary>
    ''' Provides a secondary handler for the ObjectToRemove property changed event.
    ''' </summary>
    ''' <param name="oldValue">The old value.</param>
    ''' <param name="newValue">The new value.</param>
    Protected Overridable Sub OnObjectToRemoveChanged(ByVal oldValue As Object, ByVal newValue As Object)
        ' A new object may change whether the command can run, so listeners are told to re-query.
        RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Gets or sets the object to remove from the collection.
    ''' </summary>
    Public Property ObjectToRemove() As Object
        Get
            Return GetValue(ObjectToRemoveProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(ObjectToRemoveProperty, value)
        End Set
    End Property

    Private Shared Sub OnCollectionChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim obj As RemoveObjectFromCollectionCommand = CType(o, RemoveObjectFromCollectionCommand)
        If obj IsNot Nothing Then
            obj.OnCollectionChanged(CType(e.OldValue, IList), CType(e.NewValue, IList))
        End If
    End Sub

    ''' <summary>
    ''' Provides a secondary handler for the Collection property changed event.
    ''' </summary>
    ''' <param name="oldValue">The old value.</param>
    ''' <param name="newValue">The new value.</param>
    Protected Overridable Sub OnCollectionChanged(ByVal oldValue As IList, ByVal newValue As IList)
        ' Same as for ObjectToRemove: a new or cleared list changes executability.
        RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Gets or sets the collection to remove the object from.
    ''' </summary>
    Public Property Collection() As IList
        Get
            Return CType(GetValue(CollectionProperty), IList)
        End Get
        Set(ByVal value As IList)
            SetValue(CollectionProperty, value)
        End Set
    End Property

    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
        ' The command parameter is ignored; the command can run only when both a list and an
        ' object are set.
        If Collection Is Nothing OrElse ObjectToRemove Is Nothing Then
            Return False
        End If
        Return True
    End Function

    Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
        If Not CanExecute(parameter) Then
            ' Callers that skip CanExecute get an exception instead of a silent no-op.
            Throw New InvalidOperationException("The command is not executable.")
        End If
        ' IList.Remove removes the first element equal to the object and leaves the list unchanged
        ' if none is found; read-only or fixed-size lists throw NotSupportedException.
        Collection.Remove(ObjectToRemove)
    End Sub
End Class
