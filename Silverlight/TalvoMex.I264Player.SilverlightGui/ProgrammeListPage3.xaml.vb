' Shows a paged movie list fed by a ProgrammeListSideBar3 sidebar. Once loaded, the private
' DataSource property follows the sidebar's MovieListSource, and each new value is copied into a
' WithEvents field so this page's handlers track the current source. Item containers realized on
' the outgoing page are collected when a page change begins and released asynchronously when it
' completes, after which the list scrolls to its top. A bindable command raises
' NotifySwitchToPlayerPage for listeners, and every load also calls
' MovieTimestampQueryString.UpdateTimestamp.
Imports System
Imports System.Diagnostics
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports TalvoMex.I264Player.SilverlightGui.Data
Imports System.Collections.Specialized

Imports System.ServiceModel.DomainServices.Client
Imports Microsoft.Expression.Interactivity.Core
Imports System.Windows.Input
Imports System.Windows.Data


Partial Public Class ProgrammeListPage3
    Inherits UserControl
    Implements IProgrammeListPage



#Region "Dependency properties"

#Region "default side bar"

    ''' <summary>
    ''' The change callback forwards through the static handler to the overridable instance hook,
    ''' which does nothing here.
    ''' </summary>
    Public Shared ReadOnly DefaultSidebarProperty As DependencyProperty = DependencyProperty.Register("DefaultSidebar", GetType(Object), GetType(ProgrammeListPage3), New PropertyMetadata(Nothing, AddressOf OnDefaultSidebarChanged))
    Protected Overridable Sub OnDefaultSidebarChanged(ByVal oldValue As Object, ByVal newValue As Object)

    End Sub

    Private Shared Sub OnDefaultSidebarChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim control As ProgrammeListPage3 = CType(o, ProgrammeListPage3)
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
    ''' Registered privately, so the value arrives from the Loaded binding, and its callback copies
    ''' it into _dataSource.
    ''' </summary>
    Private Shared ReadOnly DataSourceProperty As DependencyProperty = DependencyProperty.Register("DataSource", GetType(MovieListDataSource), GetType(ProgrammeListPage3), New PropertyMetadata(Nothing, AddressOf OnDataSourceChanged))

    ''' <summary>
    ''' Assigning this WithEvents field moves the Handles-clause handlers from the old source to the
    ''' new one.
    ''' </summary>
    Private WithEvents _dataSource As MovieListDataSource
    ''' <summary>
    ''' Raised only by NotifySwitchToPlayerPageCommand.
    ''' </summary>
    Public Event NotifySwitchToPlayerPage As EventHandler
    Public ReadOnly Property NotifySwitchToPlayerPageCommand As System.Windows.Input.ICommand
        Get
            ' A Static local in an instance property is kept per instance, so each page builds one
            ' ActionCommand on first read and returns that same object afterwards. The lambda
            ' captures this page as the event sender.
            Static command As ActionCommand = New ActionCommand(Sub()
                                                                    RaiseEvent NotifySwitchToPlayerPage(Me, EventArgs.Empty)

                                                                End Sub)
            Return command
        End Get
    End Property
    Protected Overridable Sub OnDataSourceChanged(ByVal oldValue As MovieListDataSource, ByVal newValue As MovieListDataSource)
        _dataSource = newValue

    End Sub

    Private Shared Sub OnDataSourceChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim control As ProgrammeListPage3 = CType(o, ProgrammeListPage3)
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
    ''' Holds containers gathered by PageChanging until PageChanged releases them, and is Nothing
    ''' between switches.
    ''' </summary>
    Private _disposer As VisualTreeDisposer
    Public Sub New()

        ' A failure while building or registering the page fires a debug assertion carrying the
        ' exception text and is then rethrown, so construction still fails.
        Try
            InitializeComponent()
            ' Created before Loaded so the binding path DefaultSidebar.MovieListSource has a
            ' target on first load.
            DefaultSideBar = New ProgrammeListSideBar3
            ' Unsourced XAML bindings resolve against this page.
            Me.DataContext = Me
            PageCache.Register(Of IProgrammeListPage)(Me)
        Catch ex As Exception
            Debug.Assert(False, ex.ToString)
            Throw
        End Try

    End Sub


    Private Sub ProgrammeListPage3_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Replacing the sidebar or its MovieListSource updates DataSource through this binding,
        ' and a repeated Loaded replaces the earlier binding.
        Me.SetBinding(DataSourceProperty, New Binding("DefaultSidebar.MovieListSource") With {.Source = Me})
        ' Runs after the binding on every Loaded, so the timestamp is refreshed each time the page
        ' enters the visual tree.
        MovieTimestampQueryString.UpdateTimestamp()
    End Sub

    Private Sub _dataSource_CollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _dataSource.CollectionChanged
    End Sub

    Private Sub _dataSource_PageChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _dataSource.PageChanged
        ' Releases the old page's containers in the background and clears the field so the next
        ' switch starts a new collection.
        If _disposer IsNot Nothing Then
            _disposer.ExecuteAsync()
            _disposer = Nothing
        End If
        ' Prevents ScrollIntoView from indexing an empty list.
        If ListBox.Items.Count > 0 Then
            ListBox.ScrollIntoView(ListBox.Items(0))
        End If
    End Sub

    Private Sub _dataSource_PageChanging(ByVal sender As Object, ByVal e As System.ComponentModel.PageChangingEventArgs) Handles _dataSource.PageChanging
        ' Two PageChanging events without a PageChanged between them share one disposer.
        If _disposer Is Nothing Then
            _disposer = New VisualTreeDisposer()
        End If
        Dim itemsCount As Integer = CInt(If(ListBox.Items Is Nothing, 0, ListBox.Items.Count))
        For i As Integer = 0 To itemsCount - 1
            ' Unrealized (virtualized) items have no container and yield Nothing, so they are
            ' skipped; an empty list skips the loop entirely.
            Dim container As DependencyObject = ListBox.ItemContainerGenerator.ContainerFromIndex(i)
            If container Is Nothing Then
                Continue For
            End If
            _disposer.Add(container)
        Next
    End Sub


End Class
