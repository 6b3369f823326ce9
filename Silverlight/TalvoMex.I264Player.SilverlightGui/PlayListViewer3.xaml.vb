' Builds a play list view bound to the shared play list's collection view. Once the view is
' loaded, it writes its chain of visual ancestors to the debug output, including the name and
' vertical alignment of each element and the scroll settings of any ScrollViewer.
Imports TalvoMex.I264Player.SilverlightGui.PlayListServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class PlayListViewer3

    Public Sub New()
        Me.InitializeComponent()
        Me.DataContext = PlayList.Instance.CollectionView
    End Sub

    Private Sub PlayListViewer3_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Examine parents to see if somehow the top level scrollviewer gets removed.
        Debug.WriteLine("Dumping visual tree for PlayListViewer3:")
        Dim o As DependencyObject = Me
        ' Walks from this control up through each visual parent until GetParent returns Nothing at
        ' the root, logging every type name.
        While Not o Is Nothing
            Debug.WriteLine(o.GetType().FullName)
            If TypeOf o Is FrameworkElement Then
                Dim element As FrameworkElement = o
                Debug.WriteLine("-> Name = {0}, VerticalAlignment = {1}", element.Name, element.VerticalAlignment)
            End If
            ' A ScrollViewer is also a FrameworkElement, so it gets both the name line and the
            ' scroll settings line.
            If TypeOf o Is ScrollViewer Then
                Dim sv As ScrollViewer = o
                Debug.WriteLine("-> VerticalScrollBarVisibility = {0}, VerticalContentAlignment = {1}",
                                sv.VerticalScrollBarVisibility, sv.VerticalContentAlignment)
            End If
            o = VisualTreeHelper.GetParent(o)
        End While
        Debug.WriteLine("Complete")
    End Sub

End Class
