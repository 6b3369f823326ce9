' Starts loading comments for the MovieItem bound to ItemBinding each time its trigger fires.
Imports System.Windows.Interactivity
Imports System.Windows
Imports System.Diagnostics
Imports TalvoMex.I264Player.SilverlightGui.Data

Namespace Interactivity.Data
    Public Class LoadMovieItemCommentsAction
        Inherits TriggerAction(Of FrameworkElement)

        ''' <summary>
        ''' ItemBinding defaults to Nothing. Its change callback only forwards to an overridable
        ''' hook that does nothing here, so the item is read only inside Invoke.
        ''' </summary>
        Public Shared ReadOnly ItemBindingProperty As DependencyProperty = DependencyProperty.Register("ItemBinding", GetType(MovieItem), GetType(LoadMovieItemCommentsAction), New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnItemBindingChanged)))

        Private Shared Sub OnItemBindingChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim c As LoadMovieItemCommentsAction = DirectCast(o, LoadMovieItemCommentsAction)
            If c IsNot Nothing Then
                c.OnItemBindingChanged(CType(e.OldValue, MovieItem), CType(e.NewValue, MovieItem))
            End If
        End Sub
        Protected Overridable Sub OnItemBindingChanged(ByVal oldValue As MovieItem, ByVal newValue As MovieItem)
        End Sub


        Public Property ItemBinding() As MovieItem
            Get
                Return GetValue(ItemBindingProperty)
            End Get
            Set(ByVal value As MovieItem)
                SetValue(ItemBindingProperty, value)
            End Set
        End Property

        Protected Overrides Sub Invoke(ByVal parameter As Object)

            Dim item = Me.ItemBinding
            ' Without an item, Invoke raises a debug assertion and returns without loading
            ' anything. Otherwise it calls LoadCommentsAsync on the item and keeps no reference to
            ' the result.
            If item Is Nothing Then
                Debug.Assert(False, "ItemBinding is not set!")
                Return
            End If
            item.LoadCommentsAsync()
        End Sub
    End Class
End Namespace
