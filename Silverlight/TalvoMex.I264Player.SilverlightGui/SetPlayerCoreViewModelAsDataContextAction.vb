' Sets the target element's DataContext to the imported player view model when triggered. The Lazy
' import, satisfied in the constructor, defers creating that view model until the first Invoke.
Imports System.ComponentModel.Composition
Imports System.Windows
Imports System.Windows.Interactivity

Public Class SetPlayerCoreViewModelAsDataContextAction
   Inherits TargetedTriggerAction(Of FrameworkElement)

   Sub New()
      CompositionManager.SatisfyImports(Me)
   End Sub

   <Import()>
   Public Property ViewModel As Lazy(Of PlayerCoreViewModelBehavior)

   Protected Overrides Sub Invoke(parameter As Object)
      Me.Target.DataContext = Me.ViewModel.Value
   End Sub

End Class
