' Binds the attached element's Visibility to the player view model's IsVideoPresent. The element
' is shown while video is present, or, with IsVisibleWhenPlaying False, only while it is absent.
' The binding is built once, in a dispatcher callback queued on attach, after the view model
' import is satisfied. Detaching clears the local Visibility value.
Imports System.ComponentModel.Composition
Imports System.Windows
Imports System.Windows.Interactivity
Imports System.Windows.Data
Imports TalvoMex.I264Player.SilverlightGui.Converters

Namespace Behaviors
Public Class SetVisibilityByPlayingStateBehavior
   Inherits Behavior(Of FrameworkElement)

   ''' <summary>
   ''' Defaults to True. The value is read only when the binding is built, so changing it after
   ''' attach does not swap the converter's inversion.
   ''' </summary>
   Public Shared ReadOnly IsVisibleWhenPlayingProperty As DependencyProperty = DependencyProperty.Register("IsVisibleWhenPlaying", GetType(Boolean), GetType(SetVisibilityByPlayingStateBehavior), New PropertyMetadata(True, AddressOf OnIsVisibleWhenPlayingChanged))
   Private Shared Sub OnIsVisibleWhenPlayingChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
      Dim that = DirectCast(o, SetVisibilityByPlayingStateBehavior)
      If that Is Nothing Then Return
      that.OnIsVisibleWhenPlayingChanged(CType(e.OldValue, Boolean), CType(e.NewValue, Boolean))
   End Sub
   Protected Overridable Sub OnIsVisibleWhenPlayingChanged(ByVal oldValue As Boolean, ByVal newValue As Boolean)
   End Sub
   Public Property IsVisibleWhenPlaying() As Boolean
      Get
         Return GetValue(IsVisibleWhenPlayingProperty)
      End Get
      Set(ByVal value As Boolean)
         SetValue(IsVisibleWhenPlayingProperty, value)
      End Set
   End Property

   <Import()>
   Public Property ViewModel As PlayerCoreViewModelBehavior

   Protected Overrides Sub OnAttached()
      MyBase.OnAttached()
      ' Queued on the dispatcher, so for a moment after attach the element keeps whatever
      ' Visibility it had before.
      Me.Dispatcher.BeginInvoke(DirectCast(Sub()
                                              If ViewModel Is Nothing Then CompositionManager.SatisfyImports(Me)
                                              AssociatedObject.SetBinding(UIElement.VisibilityProperty, _
                                                                          New Binding("IsVideoPresent") With {.Source = ViewModel, .Converter = New BooleanVisibilityConverter With {.InvertValue = Not IsVisibleWhenPlaying}})
                                           End Sub, Action))
   End Sub

   Protected Overrides Sub OnDetaching()
      ' ClearValue removes the binding set on attach, so Visibility falls back to its style or
      ' default value.
      AssociatedObject.ClearValue(UIElement.VisibilityProperty)
      MyBase.OnDetaching()
   End Sub

End Class
End Namespace
