' Hosts a paged movie list whose source comes from its sidebar. On load, the private DataSource
' property is bound to the MovieListSource of whatever DefaultSideBar holds, and each change is
' copied into a WithEvents field so the page handlers follow the current source. Around each page
' switch, PageChanging collects the realized list item containers into a VisualTreeDisposer.
' PageChanged then releases them asynchronously and scrolls the list back to its first item.
Imports System
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports TalvoMex.I264Player.SilverlightGui.Data
Imports System.Collections.Specialized
Imports System.Windows.Data
Imports System.ServiceModel.DomainServices.Client



Partial Public Class ProgrammeListPage
    Inherits UserControl
    Implements IProgrammeListPage

#Region "Dependency properties"

#Region "default side bar"

    ''' <summary>
    ''' The metadata callback routes every value change through the static handler below to the
    ''' overridable instance hook.
    ''' </summary>
    Public Shared ReadOnly DefaultSidebarProperty As DependencyProperty = DependencyProperty.Register("DefaultSidebar", GetType(Object), GetType(ProgrammeListPage), New PropertyMetadata(Nothing, AddressOf OnDefaultSidebarChanged))
    ''' <summary>
    ''' This is an empty hook that derived pages can override to react to a new sidebar.
    ''' </summary>
    Protected Overridable Sub OnDefaultSidebarChanged(ByVal oldValue As Object, ByVal newValue As Object)

    End Sub

    Private Shared Sub OnDefaultSidebarChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim control As ProgrammeListPage = CType(o, ProgrammeListPage)
        If (control IsNot Nothing) Then
            control.OnDefaultSidebarChanged(e.OldValue, e.NewValue)
        End If
    End Sub

    ''' <summary>
    ''' Gets/sets default side bar field.
    ''' </summary>
    Public Property DefaultSideBar() As Object Implements IProgrammeListPage.DefaultSideBar
        Get
            Return GetValue(DefaultSidebarProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(DefaultSidebarProperty, value)
        End Set
    End Property
#End Region

#Region "This is the data source that is bound to the listbox"

    ''' <summary>
    ''' Registered privately, so its value normally arrives through the binding made in the Loaded
    ''' handler, and its change callback keeps _dataSource in step.
    ''' </summary>
    Private Shared ReadOnly DataSourceProperty As DependencyProperty = DependencyProperty.Register("DataSource", GetType(MovieListDataSource), GetType(ProgrammeListPage), New PropertyMetadata(Nothing, AddressOf OnDataSourceChanged))

    ''' <summary>
    ''' Assigning a WithEvents field detaches the Handles-clause handlers from the previous source
    ''' and attaches them to the new one, so only the current source's events reach this page.
    ''' </summary>
    Private WithEvents _dataSource As MovieListDataSource
    Protected Overridable Sub OnDataSourceChanged(ByVal oldValue As MovieListDataSource, ByVal newValue As MovieListDataSource)
        _dataSource = newValue

    End Sub

    Private Shared Sub OnDataSourceChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim control As ProgrammeListPage = CType(o, ProgrammeListPage)
        If (control IsNot Nothing) Then
            control.OnDataSourceChanged(CType(e.OldValue, MovieListDataSource), CType(e.NewValue, MovieListDataSource))
        End If
    End Sub

    ''' <summary>
    ''' Gets/sets data source field.
    ''' </summary>
    Public Property DataSource() As MovieListDataSource Implements IProgrammeListPage.DataSource
        Get
            Return GetValue(DataSourceProperty)
        End Get
        Set(ByVal value As MovieListDataSource)
            SetValue(DataSourceProperty, value)
        End Set
    End Property

#End Region

#End Region

    ''' <summary>
    ''' Holds the containers collected by PageChanging until PageChanged runs, and is Nothing
    ''' between page switches.
    ''' </summary>
    Private _disposer As VisualTreeDisposer
    Private Sub ProgrammeListPage_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The path is resolved against this page, so replacing DefaultSideBar or its
        ' MovieListSource pushes a new value into DataSource. Loaded can fire again when the page
        ' re-enters the tree, and each call replaces the earlier binding.
        Me.SetBinding(DataSourceProperty, New Binding("DefaultSidebar.MovieListSource") With {.Source = Me})
    End Sub
    Public Sub New()
        InitializeComponent()
        ' The sidebar exists before the Loaded binding runs, so the binding finds a source on
        ' first load.
        DefaultSideBar = New CategoryList
        ' XAML bindings without an explicit source resolve against the page itself.
        Me.DataContext = Me
        PageCache.Register(Of IProgrammeListPage)(Me)
    End Sub

    Private Sub _dataSource_CollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _dataSource.CollectionChanged
    End Sub

    Private Sub _dataSource_PageChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _dataSource.PageChanged
        ' Releases the previous page's containers in the background and clears the field so the
        ' next PageChanging starts a fresh collection; without a preceding PageChanging nothing is
        ' released.
        If _disposer IsNot Nothing Then
            _disposer.ExecuteAsync()
            _disposer = Nothing
        End If
        ' Guards ScrollIntoView against an empty list.
        If ListBox.Items.Count > 0 Then
            ListBox.ScrollIntoView(ListBox.Items(0))
        End If
    End Sub

    Private Sub _dataSource_PageChanging(ByVal sender As Object, ByVal e As System.ComponentModel.PageChangingEventArgs) Handles _dataSource.PageChanging
        ' Reuses an existing disposer when two PageChanging events arrive with no PageChanged
        ' between them, so both sets of containers are released together.
        If _disposer Is Nothing Then
            _disposer = New VisualTreeDisposer()
        End If
        Dim itemsCount As Integer = CInt(If(ListBox.Items Is Nothing, 0, ListBox.Items.Count))
        For i As Integer = 0 To itemsCount - 1
            ' ContainerFromIndex returns Nothing for items whose containers were never generated,
            ' such as virtualized rows, and those are skipped; with 0 items the loop body never
            ' runs.
            Dim container As DependencyObject = ListBox.ItemContainerGenerator.ContainerFromIndex(i)
            If container Is Nothing Then
                Continue For
            End If
            _disposer.Add(container)
        Next
    End Sub
End Class
