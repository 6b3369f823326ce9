' Pops up a tooltip above the attached element when the player view model reports new track info
' and there is a choice of tracks, and closes it two seconds later. The view model arrives through
' an import that is satisfied on the dispatcher after construction. The WithEvents backing field
' wires GotTrackInfo, so each assignment to ViewModel moves the handler to the new instance.
' ToolTip and Message must both be set from markup before track info arrives.
Imports System.ComponentModel.Composition
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Interactivity
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading

Namespace Behaviors
Public Class ShowTrackCountToolTipWhenInfoUpdatedBehavior
   Inherits Behavior(Of FrameworkElement)

   Public Shared ReadOnly ToolTipProperty As DependencyProperty = DependencyProperty.Register("ToolTip", GetType(ToolTip), GetType(ShowTrackCountToolTipWhenInfoUpdatedBehavior), New PropertyMetadata(System.Windows.DependencyProperty.UnsetValue, New System.Windows.PropertyChangedCallback(AddressOf OnToolTipChanged)))
   Private Shared Sub OnToolTipChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
      Dim that = DirectCast(o, ShowTrackCountToolTipWhenInfoUpdatedBehavior)
      If that Is Nothing Then Return
      that.OnToolTipChanged(CType(e.OldValue, ToolTip), CType(e.NewValue, ToolTip))
   End Sub
   Protected Overridable Sub OnToolTipChanged(ByVal oldValue As ToolTip, ByVal newValue As ToolTip)
   End Sub
   Public Property ToolTip() As ToolTip
      Get
         Return GetValue(ToolTipProperty)
      End Get
      Set(ByVal value As ToolTip)
         SetValue(ToolTipProperty, value)
      End Set
   End Property

   ''' <summary>
   ''' A composite format string: {0} receives the audio track count and {1} receives the subtitle
   ''' count minus one.
   ''' </summary>
   Public Shared ReadOnly MessageProperty As DependencyProperty = DependencyProperty.Register("Message", GetType(System.String), GetType(ShowTrackCountToolTipWhenInfoUpdatedBehavior), New PropertyMetadata(System.Windows.DependencyProperty.UnsetValue, New System.Windows.PropertyChangedCallback(AddressOf OnMessageChanged)))
   Private Shared Sub OnMessageChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
      Dim that = DirectCast(o, ShowTrackCountToolTipWhenInfoUpdatedBehavior)
      If that Is Nothing Then Return
      that.OnMessageChanged(CType(e.OldValue, String), CType(e.NewValue, String))
   End Sub
   Protected Overridable Sub OnMessageChanged(ByVal oldValue As String, ByVal newValue As String)
   End Sub
   Public Property Message() As String
      Get
         Return GetValue(MessageProperty)
      End Get
      Set(ByVal value As String)
         SetValue(MessageProperty, value)
      End Set
   End Property

   <Import()>
   Public Property ViewModel As PlayerCoreViewModelBehavior
      Get
         Return Me._viewModel
      End Get
      Set(ByVal value As PlayerCoreViewModelBehavior)
         _viewModel = value
      End Set
   End Property
   Private WithEvents _viewModel As PlayerCoreViewModelBehavior
   ''' <summary>
   ''' Started each time the tooltip opens and stopped on its first tick, so it fires once per
   ''' showing.
   ''' </summary>
   Private WithEvents _closeTimer As New DispatcherTimer() With {.Interval = TimeSpan.FromSeconds(2)}

   Sub New()
      ' Skipped at design time, so the designer never runs composition.
      If Utils.IsDesignMode Then Return
      Me.Dispatcher.BeginInvoke(Sub() CompositionManager.SatisfyImports(Me))
   End Sub

   Private Sub _viewModel_GotTrackInfo(sender As Object, e As EventArgs) Handles _viewModel.GotTrackInfo
      Debug.Assert(Me.ToolTip IsNot Nothing)
      Debug.Assert(Me.Message IsNot Nothing)
      ' Track info can arrive before attach or after detach, and without an element there is
      ' nothing to place the tooltip on.
      If Me.AssociatedObject Is Nothing Then Return
      Dim numAudioTracks As Integer = If(Me.ViewModel.AudioTracks Is Nothing, 0, Me.ViewModel.AudioTracks.Count)
      Dim numSubtitleTracks As Integer = If(Me.ViewModel.SubtitleTracks Is Nothing, 0, Me.ViewModel.SubtitleTracks.Count)
      ' Shows the tooltip only when there is more than one audio track or more than two subtitle
      ' entries. Example: 1 audio and 3 subtitle entries formats {0}=1 and {1}=2. With 1 audio and
      ' 2 subtitle entries nothing is shown.
      If numAudioTracks > 1 OrElse numSubtitleTracks > 2 Then
         Me.ToolTip.Content = String.Format(Me.Message, numAudioTracks, numSubtitleTracks - 1)
         Me.ToolTip.PlacementTarget = Me.AssociatedObject
         Me.ToolTip.Placement = PlacementMode.Top
         Me.ToolTip.IsOpen = True
         Me._closeTimer.Start()
      End If
   End Sub

   Private Sub _closeTimer_Tick(sender As Object, e As EventArgs) Handles _closeTimer.Tick
      Me.ToolTip.IsOpen = False
      Me._closeTimer.Stop()
   End Sub

End Class
End Namespace
