' Binds a target element's DataContext to the Info of a composition-supplied
' UserBasicInfoProvider. The constructor fills the imported InfoProvider. Invoke sets a binding
' rather than copying the current value.
Imports System.ComponentModel.Composition
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Interactivity
Imports TalvoMex.I264Player.SilverlightGui.Profile

Namespace Interactivity.Profile

Public Class SetBasicUserInfoDataContextAction
    Inherits TargetedTriggerAction(Of FrameworkElement)

    <Import>
    Public Property InfoProvider As UserBasicInfoProvider

    Public Sub New()
        MyBase.New()
        CompositionManager.SatisfyImports(Me)
    End Sub

    Protected Overrides Sub Invoke(parameter As Object)
        Debug.Assert(InfoProvider IsNot Nothing)
        Target.SetBinding(FrameworkElement.DataContextProperty, New Binding("Info") With {.Source = InfoProvider})
    End Sub
End Class
End Namespace
