' Base ICommand for commands that work on the player core view model obtained through composition.
' The constructor queues SatisfyImports on the dispatcher, so ViewModel is Nothing until that
' callback runs. Subclasses supply CanExecute and Execute and can call OnCanExecuteChanged when
' their conditions change.
Imports System.Windows
Imports System.Windows.Input
Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting

Public MustInherit Class PlayerCoreViewModelCommandBase
    Inherits DependencyObject
    Implements ICommand

    Private WithEvents _viewModel As PlayerCoreViewModelBehavior

    <Import()>
    Public Property ViewModel() As PlayerCoreViewModelBehavior
        Get
            Return _viewModel
        End Get
        Set(ByVal value As PlayerCoreViewModelBehavior)
            _viewModel = value
            ' Raising CanExecuteChanged here makes bound controls re-query CanExecute once the
            ' view model arrives.
            OnCanExecuteChanged()
        End Set
    End Property

    Public Sub New()
        Me.Dispatcher.BeginInvoke(Sub()
                                      CompositionManager.SatisfyImports(Me)
                                  End Sub)
    End Sub

    Public MustOverride Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
    Public MustOverride Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute

    Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

    Protected Sub OnCanExecuteChanged()
        RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
    End Sub



End Class
