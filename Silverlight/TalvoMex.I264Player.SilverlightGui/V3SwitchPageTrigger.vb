' Trigger that runs its actions, with a Nothing parameter, after any V3SwitchPageAction switches a
' page. It listens to the shared PageSwitched event only while attached.
Imports System.Windows
Imports System.Windows.Interactivity

Public Class V3SwitchPageTrigger : Inherits TriggerBase(Of DependencyObject)

    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        AddHandler V3SwitchPageAction.PageSwitched, AddressOf OnPageSwitched
    End Sub

    Protected Overrides Sub OnDetaching()
        RemoveHandler V3SwitchPageAction.PageSwitched, AddressOf OnPageSwitched
        MyBase.OnDetaching()
    End Sub

    Private Sub OnPageSwitched(ByVal sender As Object, ByVal e As EventArgs)
        InvokeActions(Nothing)
    End Sub

End Class
