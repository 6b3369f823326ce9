' Base for actions that operate on the player page exposed by the composed view model. ViewModel
' is imported through composition queued on the dispatcher from the constructor, and Page reads
' ViewModel.Page. A subclass invoked before composition has run therefore has no page to reach.
Imports System.Windows
Imports System.Windows.Interactivity
Imports TalvoMex.I264Player.Silverlight
Imports TalvoMex.I264Player.Silverlight.InteropContracts
Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Public MustInherit Class PlayerPageAction
    Inherits TriggerAction(Of DependencyObject)

    <Import()>
    Public Property ViewModel() As PlayerCoreViewModelBehavior

    Protected ReadOnly Property Page() As IPlayerPage
        Get
            Return ViewModel.Page
        End Get
    End Property

    Protected Overrides Sub OnDetaching()
        MyBase.OnDetaching()
    End Sub

    Public Sub New()
        Me.Dispatcher.BeginInvoke(Sub()
                                      CompositionManager.SatisfyImports(Me)
                                  End Sub)
    End Sub

End Class
