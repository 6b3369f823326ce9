' Keeps position updates from the player core from fighting a user's drag on the time slider.
' While a drag runs, SuspendPlayerCorePositionUpdate is set on the composed view model. When the
' drag completes, the stored position is sent to the player core and then the suspension is
' lifted. Model is imported through composition queued on the dispatcher, so it stays Nothing
' until that callback runs.
Imports System.Windows.Interactivity
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls
Imports Microsoft.Expression.Interactivity.Core
Imports System.Windows
Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Public Class PlayerControlPanelTimeSliderDragBehavior
    Inherits Behavior(Of CustomizableSlider)

    Private WithEvents _target As CustomizableSlider


    Private _Model As PlayerCoreViewModelBehavior
    <Import()>
    Public Property Model() As PlayerCoreViewModelBehavior
        Get
            Return _Model
        End Get
        Set(ByVal value As PlayerCoreViewModelBehavior)
            _Model = value
        End Set
    End Property

    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        ' Assigning the WithEvents field connects the DragStarted and DragCompleted handlers, and
        ' clearing it on detach disconnects them.
        _target = AssociatedObject
    End Sub

    Protected Overrides Sub OnDetaching()
        If Model IsNot Nothing Then
            ' Detaching mid-drag would otherwise leave position updates suspended for good.
            Model.SuspendPlayerCorePositionUpdate = False
        End If
        _target = Nothing
        MyBase.OnDetaching()
    End Sub

    Private Sub _target_DragCompleted(ByVal sender As Object, ByVal e As System.Windows.Controls.Primitives.DragCompletedEventArgs) Handles _target.DragCompleted
        ' The stored position is sent before updates resume, so the next update from the player
        ' core does not overwrite the dragged value.
        Model.SendStoredPositionToPlayerCore()
        Model.SuspendPlayerCorePositionUpdate = False
    End Sub

    Private Sub _target_DragStarted(ByVal sender As Object, ByVal e As System.Windows.Controls.Primitives.DragStartedEventArgs) Handles _target.DragStarted
        Model.SuspendPlayerCorePositionUpdate = True
    End Sub

    Public Sub New()
        Me.Dispatcher.BeginInvoke(
            Sub()
                CompositionManager.SatisfyImports(Me)
            End Sub)

    End Sub

End Class
