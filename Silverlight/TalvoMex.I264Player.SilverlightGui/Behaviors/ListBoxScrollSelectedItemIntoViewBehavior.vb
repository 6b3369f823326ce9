' Keeps the attached ListBox's selected item in view by scrolling the ScrollViewer inside its
' template. The viewer is searched for on attach and again on Loaded, because the template may not
' exist yet at attach time. Until a viewer is found, selection changes are ignored. When the
' selected item has a generated container, the offset is computed from that container's height
' times the selected index, which assumes all items are the same height. Otherwise the ListBox's
' own ScrollIntoView is used.
Imports System.Windows
Imports System.Windows.Interactivity
Imports System.Windows.Controls

Namespace Behaviors
Public Class ListBoxScrollSelectedItemIntoViewBehavior
    Inherits Behavior(Of ListBox)

    ''' <summary>
    ''' Found by FindScrollViewer and cleared on detach. Nothing means no scrolling happens.
    ''' </summary>
    Private _scrollViewer As ScrollViewer

    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()

        _scrollViewer = FindScrollViewer(AssociatedObject)
        AddHandler AssociatedObject.Loaded, AddressOf OnAssociatedObjectLoaded
        AddHandler AssociatedObject.SelectionChanged, AddressOf OnSelectionChanged
    End Sub

    Protected Overrides Sub OnDetaching()
        _scrollViewer = Nothing
        RemoveHandler AssociatedObject.Loaded, AddressOf OnAssociatedObjectLoaded
        RemoveHandler AssociatedObject.SelectionChanged, AddressOf OnSelectionChanged

        MyBase.OnDetaching()
    End Sub

    Private Sub OnAssociatedObjectLoaded(sender As Object, e As System.EventArgs)
        _scrollViewer = FindScrollViewer(AssociatedObject)
    End Sub

    ''' <summary>
    ''' Depth-first search of the visual tree below obj that returns the first ScrollViewer found.
    ''' The obj itself is never tested. Returns Nothing for a null obj or when no ScrollViewer
    ''' exists.
    ''' </summary>
    Private Function FindScrollViewer(obj As DependencyObject) As ScrollViewer
        If obj Is Nothing Then
            Return Nothing
        Else
            For i As Integer = 0 To System.Windows.Media.VisualTreeHelper.GetChildrenCount(obj) - 1
                Dim child As DependencyObject = System.Windows.Media.VisualTreeHelper.GetChild(obj, i)
                If TypeOf child Is ScrollViewer Then
                    Return DirectCast(child, ScrollViewer)
                Else
                    child = FindScrollViewer(child)
                    If child IsNot Nothing Then
                        Return DirectCast(child, ScrollViewer)
                    End If
                End If
            Next
            Return Nothing
        End If
    End Function

    Private Sub OnSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim listBox = DirectCast(sender, ListBox)
        If _scrollViewer Is Nothing Then
            Return
        End If
        If listBox.SelectedItem IsNot Nothing Then
            Dim container = TryCast(listBox.ItemContainerGenerator.ContainerFromItem(listBox.SelectedItem), FrameworkElement)
            If container Is Nothing Then
                ' No container means the item has not been generated yet, so the ListBox is left
                ' to bring it into view itself.
                listBox.ScrollIntoView(listBox.SelectedItem)
            Else
                ' For example, containers 20 high and SelectedIndex 5 give a vertical offset of
                ' 100.
                _scrollViewer.ScrollToVerticalOffset(container.ActualHeight * listBox.SelectedIndex)
            End If
        End If
    End Sub
End Class
End Namespace
