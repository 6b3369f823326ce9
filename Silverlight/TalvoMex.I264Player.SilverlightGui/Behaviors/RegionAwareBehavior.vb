' Keeps one rectangle registered with the IApplicationWindow service that matches where the
' associated element sits in root-visual coordinates, but only while the element is loaded,
' Visible and has Opacity above zero. Loaded, Unloaded, LayoutUpdated and the Opacity and
' Visibility listeners all lead to UpdateRegion, which compares against _lastBounds. _lastBounds
' is the only record of what was registered, and Rect.Empty means nothing is. Because the
' WithEvents field _associatedControl is set on attach and cleared on detach, the element's event
' handlers are live only while attached.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Interactivity
Imports System.Windows.Media
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host
Imports TalvoMex.I264Player.SilverlightGui.Interop
Namespace Behaviors
    Public Class RegionAwareBehavior
        Inherits Behavior(Of FrameworkElement)
        Private WithEvents _associatedControl As FrameworkElement

        Private WithEvents _opacityListener As New PropertyChangeNotifier()

        Private WithEvents _visibilityListener As New PropertyChangeNotifier()


        Private _lastBounds As Rect = Rect.Empty
        Private _isLoaded As Boolean
        Protected Overrides Sub OnAttached()
            MyBase.OnAttached()

            _associatedControl = Me.AssociatedObject
            _opacityListener.SetNotificationProperty(Me.AssociatedObject, "Opacity")
            _visibilityListener.SetNotificationProperty(Me.AssociatedObject, "Visibility")
            ' Loaded may already have fired before the behavior was attached, so the current state
            ' is read here instead of waiting for the Loaded handler.
            _isLoaded = Me.AssociatedObject.IsLoaded
            If _isLoaded Then
                UpdateRegion()
            End If
        End Sub

        Protected Overrides Sub OnDetaching()
            ' Clearing the WithEvents field first unhooks LayoutUpdated, Loaded and Unloaded, so
            ' no handler can register a new region after RemoveRegion runs.
            _associatedControl = Nothing
            RemoveRegion()

            _opacityListener.SetNotificationProperty(Nothing, Nothing)
            _visibilityListener.SetNotificationProperty(Nothing, Nothing)
            _lastBounds = Rect.Empty


            MyBase.OnDetaching()
        End Sub

        Private _service As IApplicationWindow
        ''' <summary>
        ''' Resolved lazily on first add or remove and then reused for the life of the behavior.
        ''' </summary>
        Private Sub EnsureService()
            If _service Is Nothing Then
                _service = ServiceManager.GetService(Of IApplicationWindow)()
            End If
        End Sub

        Private Sub RemoveRegion()
            ' An empty rectangle means nothing is registered, so the service is not called or even
            ' resolved.
            If _lastBounds.IsEmpty Then
                Return
            End If
            EnsureService()
            _service.RemoveRegion(_lastBounds.X, _lastBounds.Y, _lastBounds.Width, _lastBounds.Height)
            _lastBounds = Rect.Empty
        End Sub

        Private Sub UpdateRegion()
            ' Collapsed, zero opacity or not loaded all count as hidden and withdraw any
            ' registered region.
            Dim visible As Boolean = _isLoaded AndAlso Me.AssociatedObject.Visibility = Visibility.Visible AndAlso Me.AssociatedObject.Opacity > 0

            If Not visible Then
                RemoveRegion()
                Return
            End If
            Dim transf As System.Windows.Media.GeneralTransform
            Try
                transf = Me.AssociatedObject.TransformToVisual(Application.Current.RootVisual)
            Catch ex As ArgumentException
                _isLoaded = False
                RemoveRegion()
                Return
            End Try

            ' Only the origin is transformed and the size comes from RenderSize; for example, an
            ' origin mapped to (10, 20) with RenderSize 100x50 yields Rect(10, 20, 100, 50).
            Dim point = transf.Transform(New Windows.Point(0, 0))
            Dim b As New Windows.Rect(point, Me.AssociatedObject.RenderSize)

            ' LayoutUpdated fires on any layout pass, so unchanged bounds return here without
            ' touching the service.
            If b.Equals(_lastBounds) Then
                Return
            End If
            ' The old rectangle is withdrawn before the new one is added, which keeps at most one
            ' region registered per behavior.
            RemoveRegion()
            EnsureService()
            _service.AddRegion(b.X, b.Y, b.Width, b.Height)
            _lastBounds = b

        End Sub

        Private Sub _associatedControl_LayoutUpdated(ByVal sender As Object, ByVal e As System.EventArgs) Handles _associatedControl.LayoutUpdated
            UpdateRegion()
        End Sub

        ''' <summary>
        ''' One handler serves both listeners, since either change can flip visibility.
        ''' </summary>
        Private Sub _opacityListener_PropertyChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles _opacityListener.PropertyChanged, _visibilityListener.PropertyChanged
            UpdateRegion()
        End Sub

        Private Sub _associatedControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles _associatedControl.Loaded

            _isLoaded = True
            UpdateRegion()

        End Sub

        Private Sub _associatedControl_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles _associatedControl.Unloaded
            ' With the flag cleared, UpdateRegion treats the element as hidden and removes its
            ' region.
            _isLoaded = False

            UpdateRegion()
        End Sub
    End Class
End Namespace
