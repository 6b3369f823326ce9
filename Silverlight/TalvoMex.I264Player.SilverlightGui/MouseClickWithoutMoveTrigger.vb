' Fires its actions on a left-button release only if the global mouse position, read from the host
' IApplicationWindow service, equals the position saved at the press. Clicks that move the pointer
' in between, such as drags, therefore do not fire. Both handlers are hooked on attach and
' unhooked on detach.
Imports System.Windows
Imports System.Windows.Interactivity
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host

Public Class MouseClickWithoutMoveTrigger
    Inherits TriggerBase(Of FrameworkElement)

    ''' <summary>
    ''' Lazy, so the service is resolved on the first press or release rather than when the trigger
    ''' is built.
    ''' </summary>
    Private _service As New Lazy(Of IApplicationWindow)(Function() Interop.ServiceManager.GetService(Of IApplicationWindow)())
    Private _savedPoint As TalvoMex.I264Player.Silverlight.InteropContracts.Structures.Point
    Private Sub OnButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        _savedPoint = _service.Value.GetGlobalMousePosition
    End Sub
    Private Sub OnButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim pNow = _service.Value.GetGlobalMousePosition
        ' Only the two end points are compared. A pointer that moves away and back to the same
        ' point before release still fires. A release with no earlier press is compared against
        ' the default Point.
        If pNow.Equals(_savedPoint) Then
            InvokeActions(e)
        End If
    End Sub

    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        AddHandler AssociatedObject.MouseLeftButtonDown, AddressOf Me.OnButtonDown
        AddHandler AssociatedObject.MouseLeftButtonUp, AddressOf Me.OnButtonUp
    End Sub

    Protected Overrides Sub OnDetaching()
        RemoveHandler AssociatedObject.MouseLeftButtonDown, AddressOf Me.OnButtonDown
        RemoveHandler AssociatedObject.MouseLeftButtonUp, AddressOf Me.OnButtonUp
        MyBase.OnDetaching()
    End Sub

End Class
