' Hosts the player's video region and view model inside a Silverlight control, filling both
' through MEF imports after construction. Once imported, the view model is attached to the control
' as an Interactivity behavior. Each later change of the video region is relayed to it on the
' dispatcher as a switch-in, a switch-out or a margin update. The three custom events only forward
' handler subscriptions to the view model, and the two commands raise this control's own events.
' IPlayerPage is implemented by exposing the same region and view model.
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Expression.Interactivity.Core
Imports TalvoMex.I264Player.Silverlight.InteropContracts
Imports System.ComponentModel.Composition
Imports System.Reactive.Concurrency
Imports System.Reactive.Linq
Imports System.Collections.Generic

Public Class PlayerControlPanel3
    Implements IPlayerPage

    ''' <summary>
    ''' Changes go through the shared callback to the overridable instance handler below, which
    ''' decides how the view model reacts.
    ''' </summary>
    Public Shared ReadOnly VideoRegionProperty As DependencyProperty =
        DependencyProperty.Register("VideoRegion",
                                    GetType(System.Windows.FrameworkElement),
                                    GetType(PlayerControlPanel3), New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnVideoRegionChanged))

    Public Shared ReadOnly ViewModelProperty As DependencyProperty =
     DependencyProperty.Register("ViewModel",
                                 GetType(PlayerCoreViewModelBehavior),
                                 GetType(PlayerControlPanel3), New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnViewModelChanged))

    Private Shared Sub OnViewModelChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim ctl As PlayerControlPanel3 = o
        If ctl IsNot Nothing Then ctl.OnViewModelChanged(e.OldValue, e.NewValue)
    End Sub

    ''' <summary>
    ''' Empty hook that derived controls may override to react when the view model is replaced.
    ''' </summary>
    Protected Overridable Sub OnViewModelChanged(oldValue As PlayerCoreViewModelBehavior, newValue As PlayerCoreViewModelBehavior)
    End Sub

    ''' <summary>
    ''' Filled by SatisfyImports in the deferred constructor step, not during construction itself.
    ''' </summary>
    <Import()>
    Public Property ViewModel As PlayerCoreViewModelBehavior
        Get
            Return GetValue(ViewModelProperty)
        End Get
        Set(value As PlayerCoreViewModelBehavior)
            SetValue(ViewModelProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Occured when switching back to virtual list page
    ''' </summary>
    Public Event NotifySwitchToProgrammeListPage As EventHandler

    Public Event NotifyTogglePlayList As EventHandler

    Public ReadOnly Property NotifyTogglePlayListCommand As System.Windows.Input.ICommand
        Get
            ' A Static local in an instance member is kept per instance, so each control creates
            ' its command once, on first access, and later reads return that same object.
            Static s_dummy As New ActionCommand(Sub() RaiseEvent NotifyTogglePlayList(Me, EventArgs.Empty))
            Return s_dummy
        End Get
    End Property

    Public ReadOnly Property NotifySwitchToProgrammeListPageCommand As System.Windows.Input.ICommand
        Get
            Static s_dummy As New ActionCommand(Sub() RaiseEvent NotifySwitchToProgrammeListPage(Me, EventArgs.Empty))
            Return s_dummy
        End Get
    End Property

    Private Shared Sub OnVideoRegionChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim ctl As PlayerControlPanel3 = o
        If ctl IsNot Nothing Then ctl.OnVideoRegionChanged(e.OldValue, e.NewValue)
    End Sub

    Protected Overridable Sub OnVideoRegionChanged(oldValue As FrameworkElement, newValue As FrameworkElement)
        If Utils.IsDesignMode Then
            Return
        End If
        ' A region change that arrives while no view model is imported is dropped and not replayed
        ' later.
        If ViewModel Is Nothing Then Return 'skip
        ' Queued on the dispatcher so the view model is notified after the property change has
        ' finished.
        Dispatcher.BeginInvoke(
            Sub()
                ' For example, Nothing to an element switches in, an element to Nothing switches
                ' out, and one element to another only updates the video area margin.
                If newValue IsNot Nothing AndAlso oldValue Is Nothing Then
                    ViewModel.OnBeforeSwitchIn()
                    ViewModel.OnAfterSwitchIn()
                ElseIf newValue Is Nothing AndAlso oldValue IsNot Nothing Then
                    ViewModel.OnBeforeSwitchOut()
                    ViewModel.OnAfterSwitchOut()
                Else
                    ViewModel.UpdateVideoAreaMargin()
                End If
            End Sub)

    End Sub

    Public Property VideoRegion As FrameworkElement
        Get
            Return GetValue(VideoRegionProperty)
        End Get
        Set(value As FrameworkElement)
            SetValue(VideoRegionProperty, value)
        End Set
    End Property

    Public Sub New()
        If Utils.IsDesignMode Then
            Return
        End If
        InitializeComponent()
        ' Lets XAML bindings under SelfBinder resolve this control's commands and properties.
        SelfBinder.DataContext = Me
        ' Deferred until after construction; the Add reads ViewModel, so it must follow
        ' SatisfyImports, which sets that property.
        Dispatcher.BeginInvoke(
            Sub()
                CompositionManager.SatisfyImports(Me)
                System.Windows.Interactivity.Interaction.GetBehaviors(Me).Add(Me.ViewModel)
            End Sub)
    End Sub

    Private Sub UpdateLayout() Implements IPlayerPage.UpdateLayout
        If VideoArea IsNot Nothing Then VideoArea.UpdateLayout()
    End Sub

    Private ReadOnly Property VideoArea As System.Windows.UIElement Implements IPlayerPage.VideoArea
        Get
            Return VideoRegion
        End Get
    End Property

    ''' <summary>
    ''' With recomposition, the setter runs again whenever the providers change. Only the first
    ''' provider counts, and an empty set clears VideoRegion, which the view model sees as a
    ''' switch-out when a region was set before.
    ''' </summary>
    <ImportMany(AllowRecomposition:=True)>
    Public WriteOnly Property ImportedVideoRegion As IEnumerable(Of IVideoRegionProvider)
        Set(value As IEnumerable(Of IVideoRegionProvider))
            Dim firstVideoRegionProvider = value.FirstOrDefault
            If firstVideoRegionProvider Is Nothing Then
                Me.VideoRegion = Nothing
            Else
                Debug.Assert(firstVideoRegionProvider.VideoRegion IsNot Nothing)
                Me.VideoRegion = firstVideoRegionProvider.VideoRegion
            End If
        End Set
    End Property

    ''' <summary>
    ''' Handlers are attached to the view model's event, so ViewModel must be set before adding or
    ''' removing them; raising from here is not supported.
    ''' </summary>
    Public Custom Event FullScreenVideoAreaMouseMove As EventHandler
        AddHandler(value As EventHandler)
            AddHandler ViewModel.FullScreenVideoAreaMouseMove, value
        End AddHandler
        RemoveHandler(value As EventHandler)
            RemoveHandler ViewModel.FullScreenVideoAreaMouseMove, value
        End RemoveHandler
        RaiseEvent(sender As Object, e As EventArgs)
            Throw New NotSupportedException()
        End RaiseEvent
    End Event

    Public Custom Event VideoAreaDoubleClick As EventHandler
        AddHandler(value As EventHandler)
            AddHandler ViewModel.VideoAreaDoubleClick, value
        End AddHandler
        RemoveHandler(value As EventHandler)
            RemoveHandler ViewModel.VideoAreaDoubleClick, value
        End RemoveHandler
        RaiseEvent(sender As Object, e As EventArgs)
            Throw New NotSupportedException()
        End RaiseEvent
    End Event

    Public Custom Event GotTrackInfo As EventHandler
        AddHandler(value As EventHandler)
            AddHandler ViewModel.GotTrackInfo, value
        End AddHandler
        RemoveHandler(value As EventHandler)
            RemoveHandler ViewModel.GotTrackInfo, value
        End RemoveHandler
        RaiseEvent(sender As Object, e As EventArgs)
            Throw New NotSupportedException()
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Gives IPlayerPage callers the same view model as the public ViewModel property.
    ''' </summary>
    Private ReadOnly Property ViewModel_IPlayerPage As PlayerCoreViewModelBehavior Implements IPlayerPage.ViewModel
        Get
            Return Me.ViewModel
        End Get
    End Property
End Class
