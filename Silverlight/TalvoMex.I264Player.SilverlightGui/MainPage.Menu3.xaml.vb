Imports System.Windows.Controls
Imports System.Windows

''' <summary>
''' The UserControl that shows the "Menu3" and corresponding content for a page in page
''' </summary>
''' <remarks></remarks>
Partial Public Class Menu3
    Inherits UserControl

    Public Event SwitchPageMenuItemClick As RoutedEventHandler
    ''' <summary>
    ''' Re-raises the click with this control as sender, hiding which inner element was clicked.
    ''' </summary>
    Private Sub OnSwitchPageMenuItemClick(sender As Object, e As RoutedEventArgs)
        RaiseEvent SwitchPageMenuItemClick(Me, e)
    End Sub
    Public Sub New()

        InitializeComponent()

    End Sub
End Class
