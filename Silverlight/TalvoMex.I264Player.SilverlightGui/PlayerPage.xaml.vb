' Hosts the player view, exposing a sidebar dependency property and forwarding page-switch
' notifications and video events to a player view-model behavior attached to the page. The
' behavior is looked up lazily from the page's interaction behaviors and cached, so the ViewModel
' property, the custom event accessors and the Loaded handler all resolve the same instance. Page
' lifecycle calls (before and after switching in and out) are passed on only when a behavior is
' found. The constructor fills the sidebar with a new play list view after the XAML is
' initialized.
Imports System.Windows.Controls
Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Imports System.Reactive.Linq
Imports System.Windows.Interactivity
Imports System.Windows

Partial Public Class PlayerPage
    Implements IPageEvent
    Implements IPlayerPage


    ''' <summary>
    ''' Default sidebar for PlayerPage, whose content will appear on the right side of PlayerPage view.
    ''' Derived class can replace this by overriding this DP and set it with different content.
    ''' </summary>
    Public Shared ReadOnly DefaultSidebarProperty As DependencyProperty = DependencyProperty.Register( _
        "DefaultSidebar", _
        GetType(PlayListViewer), _
        GetType(PlayerPage), _
        New PropertyMetadata( _
            DependencyProperty.UnsetValue, _
            AddressOf OnDefaultSidebarChanged))
    ''' <summary>
    ''' Static change callback required by the dependency property system; it casts the owner and
    ''' forwards the typed old and new values to the overridable instance method, so subclasses can
    ''' react without registering their own callback.
    ''' </summary>
    Private Shared Sub OnDefaultSidebarChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim obj = DirectCast(o, PlayerPage)
        If Not Object.ReferenceEquals(obj, Nothing) Then
            obj.OnDefaultSidebarChanged(DirectCast(e.OldValue, PlayListViewer), DirectCast(e.NewValue, PlayListViewer))
        End If
    End Sub
    ''' <summary>
    ''' Empty hook called on each DefaultSidebar change; override it to respond to the old and new
    ''' sidebar values.
    ''' </summary>
    Protected Overridable Sub OnDefaultSidebarChanged(ByVal oldValue As PlayListViewer, ByVal newValue As PlayListViewer)

    End Sub


    Public Property DefaultSidebar() As PlayListViewer
        Get
            Return CType(GetValue(DefaultSidebarProperty), PlayListViewer)
        End Get
        Set(ByVal value As PlayListViewer)
            SetValue(DefaultSidebarProperty, value)
        End Set
    End Property

    Private _viewModel As PlayerCoreViewModelBehavior
    ''' <summary>
    ''' Caches the first PlayerCoreViewModelBehavior attached to this page; if none is attached yet,
    ''' the field stays Nothing and the lookup is retried on the next call.
    ''' </summary>
    Private Sub EnsureViewModel()
        If _viewModel Is Nothing Then
            _viewModel = Interaction.GetBehaviors(Me).OfType(Of PlayerCoreViewModelBehavior).FirstOrDefault
        End If
    End Sub

    ''' <summary>
    ''' 获取java层需要查询的信息
    ''' </summary>
    Public ReadOnly Property ViewModel As PlayerCoreViewModelBehavior Implements TalvoMex.I264Player.SilverlightGui.IPlayerPage.ViewModel
        Get
            EnsureViewModel()
            Return _viewModel
        End Get
    End Property


    ''' <summary>
    ''' Subscriptions are stored on the behavior's own event, not on the page, so handlers attach to
    ''' whichever behavior was resolved at subscription time.
    ''' </summary>
    Public Custom Event FullScreenVideoAreaMouseMove As EventHandler
        AddHandler(ByVal value As EventHandler)
            EnsureViewModel()
            AddHandler _viewModel.FullScreenVideoAreaMouseMove, value
        End AddHandler
        RemoveHandler(ByVal value As EventHandler)
            RemoveHandler _viewModel.FullScreenVideoAreaMouseMove, value
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As System.EventArgs)
            ' The behavior raises this event, not the page, so raising it through the page is
            ' rejected.
            Throw New NotSupportedException()
        End RaiseEvent
    End Event

    Public Custom Event VideoAreaDoubleClick As EventHandler
        AddHandler(ByVal value As EventHandler)
            EnsureViewModel()
            AddHandler _viewModel.VideoAreaDoubleClick, value
        End AddHandler
        RemoveHandler(ByVal value As EventHandler)
            RemoveHandler _viewModel.VideoAreaDoubleClick, value
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As System.EventArgs)
            Throw New NotSupportedException()
        End RaiseEvent
    End Event


    Public Custom Event GotTrackInfo As EventHandler
        AddHandler(ByVal value As EventHandler)
            EnsureViewModel()
            AddHandler _viewModel.GotTrackInfo, value
        End AddHandler
        RemoveHandler(ByVal value As EventHandler)
            RemoveHandler _viewModel.GotTrackInfo, value
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As System.EventArgs)
            Throw New NotSupportedException()
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Resolves the behavior once the page is loaded, so later accessors find the cached instance.
    ''' </summary>
    Private Sub PlayerPage_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        EnsureViewModel()
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.    


        Me.DefaultSidebar = New PlayListViewer
    End Sub


    Public Sub OnAfterSwitchIn() Implements TalvoMex.I264Player.SilverlightGui.IPageEvent.OnAfterSwitchIn
        ' Each switch method reads ViewModel, which retries the behavior lookup, and does nothing
        ' when no behavior is attached.
        If Me.ViewModel Is Nothing Then
            Return
        Else
            Me.ViewModel.OnAfterSwitchIn()
        End If

    End Sub

    Public Sub OnAfterSwitchOut() Implements TalvoMex.I264Player.SilverlightGui.IPageEvent.OnAfterSwitchOut
        If Me.ViewModel Is Nothing Then
            Return
        Else
            Me.ViewModel.OnAfterSwitchOut()
        End If
    End Sub

    Public Sub OnBeforeSwitchIn() Implements TalvoMex.I264Player.SilverlightGui.IPageEvent.OnBeforeSwitchIn
        If Me.ViewModel Is Nothing Then
            Return
        Else
            Me.ViewModel.OnBeforeSwitchIn()
        End If
    End Sub

    Public Sub OnBeforeSwitchOut() Implements TalvoMex.I264Player.SilverlightGui.IPageEvent.OnBeforeSwitchOut
        If Me.ViewModel Is Nothing Then
            Return
        Else
            Me.ViewModel.OnBeforeSwitchOut()
        End If
    End Sub

    ''' <summary>
    ''' This explicit interface implementation, under a private name, maps IPlayerPage.VideoArea to
    ''' the element named VideoArea in the XAML.
    ''' </summary>
    Private ReadOnly Property VideoArea1 As System.Windows.UIElement Implements TalvoMex.I264Player.SilverlightGui.IPlayerPage.VideoArea
        Get
            Return Me.VideoArea
        End Get
    End Property

    ''' <summary>
    ''' Maps IPlayerPage.UpdateLayout to the inherited layout pass, so callers holding only the
    ''' interface can force a synchronous layout.
    ''' </summary>
    Private Sub UpdateLayout1() Implements TalvoMex.I264Player.SilverlightGui.IPlayerPage.UpdateLayout
        Me.UpdateLayout()
    End Sub
End Class
