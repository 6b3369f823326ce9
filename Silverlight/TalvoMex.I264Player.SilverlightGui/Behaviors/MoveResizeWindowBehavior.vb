' Lets the user move or resize the application window by pressing the left mouse button on the
' attached element. OnAttached fetches the IApplicationWindow service once and subscribes to the
' mouse-down event, and OnDetaching unsubscribes. On each press the click point is taken relative
' to the root visual and passed with the margin to Utils.GetPointResizePosition. A returned
' position starts a resize from that position; no position starts a window move.
Imports Microsoft.Expression.Interactivity.Core
Imports System.Windows.Interactivity
Imports System.Windows
Imports TalvoMex.I264Player.Silverlight
Imports System.Windows.Input
Imports TalvoMex.I264Player.Silverlight.InteropContracts
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host
Imports TalvoMex.I264Player.SilverlightGui.Interop


Namespace Behaviors
Public Class MoveResizeWindowBehavior
    Inherits Behavior(Of FrameworkElement)

    Private _service As IApplicationWindow
    ''' <summary>
    ''' Default of 20; it is handed to Utils.GetPointResizePosition with every click point and can
    ''' be changed through Margin.
    ''' </summary>
    Private _margin As Integer = 20

    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        Try
            ' Reattaching reuses the cached service. A lookup failure trips the assertion in debug
            ' builds and is rethrown, so the behavior never attaches without a service.
            If _service Is Nothing Then
                Debug.Assert(ServiceManager.IsProviderReady)
                _service = ServiceManager.GetService(Of IApplicationWindow)()
            End If
        Catch ex As Exception
            Debug.Assert(False, ex.ToString)
            Throw
        End Try

        AddHandler AssociatedObject.MouseLeftButtonDown, AddressOf OnMouseLeftButtonDown
    End Sub

    Protected Overrides Sub OnDetaching()
        MyBase.OnDetaching()

        RemoveHandler AssociatedObject.MouseLeftButtonDown, AddressOf OnMouseLeftButtonDown
    End Sub

    Public Property Margin() As Integer
        Get
            Return _margin
        End Get
        Set(ByVal value As Integer)
            _margin = value
        End Set
    End Property

    Private Sub OnMouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' Full-screen mode and presses already handled elsewhere are left alone.
        If FullScreenService.Instance.IsActive Then
            Return
        End If

        If e.Handled Then
            Return
        End If

        ' The press is marked handled before the move or resize starts, so outer elements with
        ' this behavior ignore the same press.
        e.Handled = True
        Dim pt As Point = e.GetSafePosition(Application.Current.RootVisual)
        Dim pos = Utils.GetPointResizePosition(pt, _margin)
        If pos.HasValue Then
            _service.StartResize(pos.Value)
        Else
            _service.StartMove()
        End If

    End Sub
End Class
End Namespace
