' Starts loading details for a MovieItem, taking the Item property when it is set and otherwise
' the selected entry of the target Selector. The action only calls LoadDetailsAsync on the chosen
' item and does not observe the outcome.
Imports System.Windows.Interactivity
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Diagnostics
Imports TalvoMex.I264Player.SilverlightGui.Data

Namespace Interactivity.Data
    Public Class LoadSelectedMovieItemDetailsAction
        Inherits TargetedTriggerAction(Of Selector)
        ''' <summary>
        ''' The change callback only forwards to an overridable hook that does nothing here, so Item
        ''' is read only inside Invoke.
        ''' </summary>
        Public Shared ReadOnly ItemProperty As DependencyProperty = DependencyProperty.Register("Item", GetType(MovieItem), GetType(LoadSelectedMovieItemDetailsAction), New PropertyMetadata(DependencyProperty.UnsetValue, New PropertyChangedCallback(AddressOf OnItemChanged)))


        Public Sub New()
        End Sub

        Private Shared Sub OnItemChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim obj2 = DirectCast(o, LoadSelectedMovieItemDetailsAction)
            If obj2 IsNot Nothing Then
                obj2.OnItemChanged(DirectCast(e.OldValue, MovieItem), DirectCast(e.NewValue, MovieItem))
            End If
        End Sub

        Protected Overridable Sub OnItemChanged(ByVal oldValue As MovieItem, ByVal newValue As MovieItem)
        End Sub

        Public Property Item() As MovieItem
            Get
                Return DirectCast(MyBase.GetValue(ItemProperty), MovieItem)
            End Get
            Set(ByVal value As MovieItem)
                MyBase.SetValue(ItemProperty, value)
            End Set
        End Property


        Protected Overrides Sub Invoke(ByVal o As Object)
            ' With no Item and no selection nothing loads.
            If (Me.Item Is Nothing AndAlso Me.Target.SelectedIndex < 0) Then
                Return
            Else
                ' Item takes precedence. Because AndAlso and If short-circuit, Target is not read
                ' at all when Item is set. Otherwise the entry at SelectedIndex is cast with
                ' TryCast, so an entry of another type gives Nothing.
                Dim movie = If(Me.Item, TryCast(Me.Target.Items(Me.Target.SelectedIndex), SilverlightGui.Data.MovieItem))
                If movie IsNot Nothing Then
                    movie.LoadDetailsAsync()
                Else
                    ' The assertion message names the selected item's runtime type, or "nothing"
                    ' when SelectedItem is null, showing why no MovieItem was found.
                    Debug.Assert(False, If(Target.SelectedItem Is Nothing, "nothing", Target.SelectedItem.GetType.FullName))
                End If
            End If

        End Sub
    End Class
End Namespace
