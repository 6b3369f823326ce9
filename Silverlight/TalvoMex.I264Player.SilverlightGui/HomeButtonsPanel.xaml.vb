' Code-behind for a panel that re-raises its button click as HomeButtonClick, with the panel as
' sender.
Imports System.Windows

Partial Public Class HomeButtonsPanel
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub OnHomeButtonClick(sender As Object, e As System.Windows.RoutedEventArgs)
        RaiseEvent HomeButtonClick(Me, e)
    End Sub

    Public Event HomeButtonClick As RoutedEventHandler
End Class
