' Attaches to a framework element and, while the element is loaded, publishes it through MEF as an
' IVideoRegionProvider, keeps its Visibility in step with whether the view model reports video,
' and attaches the behavior's own triggers to it. Loaded and Unloaded events, and outside writes
' to Visibility caught by a PropertyChangeNotifier, move the behavior between registered and
' unregistered states. A non-Nothing _associatedObject marks the registered state. Through
' WithEvents fields it follows view model state changes, layout updates and left-button clicks,
' and a release at the same global position as the press toggles play/pause.
Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Imports System.ComponentModel.Composition.Primitives
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interactivity
Imports TalvoMex.I264Player.Silverlight.InteropContracts, TalvoMex.I264Player.Silverlight.InteropContracts.Host, TalvoMex.I264Player.Silverlight.InteropContracts.Structures
Imports System
Imports System.Diagnostics

Namespace Behaviors
''' <summary>
''' Provides a behavior that registers its element as a video region and toggles play / pause
''' when the video area is clicked
''' </summary>
Public Class VideoRegionBehavior
    Inherits Behavior(Of FrameworkElement)
#Region "Member Variables"
    ''' <summary>
    ''' Specifies the first mouse down point
    ''' </summary>
    Private _leftButtonDownPoint As Silverlight.InteropContracts.Structures.Point
#End Region

    Private Shared Sub OnIsMainVideoRegionChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' The cast throws for a non-matching type, so the Nothing check only stops a null sender.
        Dim x = CType(CType(o, VideoRegionBehavior), VideoRegionBehavior)
        If x Is Nothing Then Exit Sub

        x.OnIsMainVideoRegionChanged(CType(e.OldValue, Boolean), CType(e.NewValue, Boolean))
    End Sub
    ''' <summary>
    ''' This does nothing here and is an override point for derived behaviors. The value is also
    ''' read once, when the provider part is first created.
    ''' </summary>
    Protected Overridable Sub OnIsMainVideoRegionChanged(oldValue As Boolean, newValue As Boolean)
    End Sub
    Public Property IsMainVideoRegion() As Boolean
        Get
            Return CType(MyBase.GetValue(IsMainVideoRegionProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            MyBase.SetValue(IsMainVideoRegionProperty, value)
        End Set
    End Property
    Public Shared ReadOnly IsMainVideoRegionProperty As DependencyProperty = DependencyProperty.Register("IsMainVideoRegion", GetType(Boolean), GetType(VideoRegionBehavior), New PropertyMetadata(False, New PropertyChangedCallback(AddressOf OnIsMainVideoRegionChanged)))

    ''' <summary>
    ''' Assigning this WithEvents field hooks StateChanged, and setting it to Nothing unhooks it.
    ''' AttachEvent and DetachEvent rely on this.
    ''' </summary>
    Private WithEvents _viewModelEvent As PlayerCoreViewModelBehavior
    ''' <summary>
    ''' Assigning this hooks the mouse and LayoutUpdated handlers. It is Nothing exactly while the
    ''' region is unregistered, which the visibility handler uses as its state flag.
    ''' </summary>
    Private WithEvents _associatedObject As FrameworkElement
    ''' <summary>
    ''' This keeps the same provider part across unload and load cycles, and only OnDetaching clears
    ''' it.
    ''' </summary>
    Private _objectPart As ComposablePart
    Private WithEvents _visibilityListener As New PropertyChangeNotifier
    ''' <summary>
    ''' This runs the full unload path, including clearing the visibility listener, so the region
    ''' returns only through a later OnAssociatedObjectLoaded, such as another Loaded event.
    ''' </summary>
    Public Sub TemporarilyCloseVideoRegion()
        Me.OnAssociatedObjectUnloaded(AssociatedObject, EventArgs.Empty)
    End Sub
    Private Sub UpdateVisibility()
        'temporarily disable listener so we don't cause recursion
        Dim b = _visibilityListener.Enabled
        ' Without this, the Visibility write would reach _visibilityListener_PropertyChanged and
        ' unload or reload the region.
        _visibilityListener.Enabled = False
        AssociatedObject.Visibility =
            If(ViewModel.IsVideoPresent, Visibility.Visible, Visibility.Collapsed)
        _visibilityListener.Enabled = b
    End Sub

    Private ReadOnly Property Triggers As IAttachedObject
        Get
            ' These are the triggers attached to the behavior itself. They are attached to the
            ' element only while the region is registered.
            Return Interaction.GetTriggers(Me)
        End Get
    End Property
    Private Sub OnAssociatedObjectLoaded(sender As Object, e As EventArgs)
        ' Events are hooked first so that UpdateVisibility below can use the listener and
        ' ViewModel.
        AttachEvent()

        Dim batch As New CompositionBatch
        ' The first load creates and exports a VideoRegionProvider. Later loads re-add the same
        ' part, so importers get the same provider instead of a new one.
        If _objectPart Is Nothing Then
            _objectPart = batch.AddExportedValue(Of IVideoRegionProvider)(New VideoRegionProvider(AssociatedObject, Me.IsMainVideoRegion))
        Else
            batch.AddPart(_objectPart)
        End If

        ' Nothing reaches the container until the batch is composed.
        CompositionManager.Compose(batch)

        Me.UpdateVisibility()

        ' The guard avoids attaching the trigger collection twice when a load runs again without
        ' an unload in between.
        If Triggers.AssociatedObject Is Nothing Then
            Triggers.Attach(AssociatedObject)
        End If
    End Sub
    Private Sub OnAssociatedObjectUnloaded(sender As Object, e As EventArgs)
        If Triggers.AssociatedObject IsNot Nothing Then
            Triggers.Detach()
        End If

        ' Removing the part withdraws the provider from importers. _objectPart itself is kept so
        ' that the next load can add it back.
        If _objectPart IsNot Nothing Then
            Dim batch As New CompositionBatch
            batch.RemovePart(_objectPart)
            CompositionManager.Compose(batch)
        End If

        DetachEvent()
    End Sub
    Private Sub AttachEvent()
        _viewModelEvent = ViewModel
        _associatedObject = AssociatedObject

        ' Listening starts only after registration, which lets outside Visibility writes unload or
        ' reload the region.
        _visibilityListener.SetNotificationProperty(AssociatedObject, "Visibility")
    End Sub
    Private Sub DetachEvent()
        ' This order mirrors AttachEvent. Clearing the WithEvents fields unhooks every view model
        ' and element handler.
        _visibilityListener.ClearNotificationProperty()

        _associatedObject = Nothing
        _viewModelEvent = Nothing
    End Sub
    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()

        AddHandler AssociatedObject.Loaded, AddressOf Me.OnAssociatedObjectLoaded
        AddHandler AssociatedObject.Unloaded, AddressOf Me.OnAssociatedObjectUnloaded
        ' When the element is already loaded its Loaded event has passed, so the handler runs
        ' directly.
        If AssociatedObject.IsLoaded() Then
            OnAssociatedObjectLoaded(AssociatedObject, EventArgs.Empty)
        End If
    End Sub
    Protected Overrides Sub OnDetaching()
        ' Handlers are removed before the unload path so that no Loaded event can re-register the
        ' region during detach.
        RemoveHandler AssociatedObject.Loaded, AddressOf Me.OnAssociatedObjectLoaded
        RemoveHandler AssociatedObject.Unloaded, AddressOf Me.OnAssociatedObjectUnloaded
        OnAssociatedObjectUnloaded(Me.AssociatedObject, EventArgs.Empty)

        ' Clearing the part makes a later attach create a fresh provider for the new element.
        _objectPart = Nothing

        MyBase.OnDetaching()
    End Sub

    Public Sub New()
        MyBase.New()

        ' This fills the imported ViewModel, which AttachEvent, UpdateVisibility and the mouse
        ' handlers all read.
        CompositionManager.SatisfyImports(Me)

        ' The behavior's trigger collection starts detached so that OnAssociatedObjectLoaded can
        ' attach it to the element.
        Interaction.GetTriggers(Me).Detach()
    End Sub
    ''' <summary>
    ''' Validate the mouse position to only register the click if the mouse isn't moving
    ''' </summary>
    Private Sub _associatedObject_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles _associatedObject.MouseLeftButtonDown
        If e.Handled Then Exit Sub

        Debug.WriteLine("_associatedObject_MouseLeftButtonDown")
        ' A press that arrives already handled is skipped, so the field keeps the position of the
        ' last unhandled press.
        _leftButtonDownPoint = _service.Value.GetGlobalMousePosition
    End Sub
    Private Sub _viewModelEvent_StateChanged(sender As Object, e As EventArgs) Handles _viewModelEvent.StateChanged
        ' Each state change re-evaluates IsVideoPresent and shows or collapses the element.
        Me.UpdateVisibility()
    End Sub
    Private Sub _associatedObject_LayoutUpdated(sender As Object, e As EventArgs) Handles _associatedObject.LayoutUpdated
        ' This runs on every layout pass while the element's events are hooked.
        ViewModel.UpdateVideoAreaMargin()
    End Sub
    Private Sub _visibilityListener_PropertyChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles _visibilityListener.PropertyChanged
        ' Only changes made from outside reach this handler, because UpdateVisibility disables the
        ' listener while it writes. Collapsed unloads the region; any other value reloads it if
        ' the element is loaded and the region is not already registered.
        If CType(e.NewValue, Visibility) = Visibility.Collapsed Then
            If _associatedObject IsNot Nothing Then
                ' The unload path clears the listener inside DetachEvent, which is why listening
                ' is restored right after.
                Me.OnAssociatedObjectUnloaded(AssociatedObject, EventArgs.Empty)
                ' Keeps listening so that a later visible value can reload the region.
                _visibilityListener.SetNotificationProperty(AssociatedObject, "Visibility")
            End If
        Else
            If _associatedObject Is Nothing AndAlso AssociatedObject.IsLoaded() Then
                Me.OnAssociatedObjectLoaded(AssociatedObject, EventArgs.Empty)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Toggle play / pause
    ''' </summary>
    Private Sub _associatedObject_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles _associatedObject.MouseLeftButtonUp
        Debug.WriteLine("_associatedObject_MouseLeftButtonUp: {0}", e.Handled)
        If e.Handled Then Exit Sub

        ' Any change of global position between press and release means no toggle. The comparison
        ' uses the structure's Equals.
        If _service.Value.GetGlobalMousePosition.Equals(_leftButtonDownPoint) Then
            'This is NOT a drag. Side effect - Currently: if you accidentally drag the mouse on the video area, you will cause a toggle/left click
            ViewModel.TogglePlayPause()
            Return
        End If
    End Sub


    ''' <summary>
    ''' The window service is resolved on first use. By then ServiceManager must have its provider,
    ''' or GetService throws.
    ''' </summary>
    Private _service As New Lazy(Of IApplicationWindow)(Function() Interop.ServiceManager.GetService(Of IApplicationWindow))
    Private _ViewModel As PlayerCoreViewModelBehavior
    ''' <summary>
    ''' MEF fills this through SatisfyImports in the constructor.
    ''' </summary>
    <Import()>
    Public Property ViewModel As PlayerCoreViewModelBehavior
        Get
            Return _ViewModel
        End Get
        Set(value As PlayerCoreViewModelBehavior)
            _ViewModel = value
        End Set
    End Property
End Class
End Namespace
