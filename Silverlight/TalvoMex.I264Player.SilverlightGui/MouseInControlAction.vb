' When invoked, this trigger action asks the host IApplicationWindow service whether the mouse
' cursor lies within the Target element's on-screen bounds. It then fires either the TrueActions
' or the FalseActions collection with the same parameter. Those collections belong to two
' DummyTrigger instances, which are added to the associated object's triggers through the
' dispatcher after attach and removed the same way on detach. Bounds are taken in root visual
' coordinates. When KeepInRootVisualBounds is true, the default, they are first shifted left and
' up so they do not extend past the root's right or bottom edge.
Imports System.Windows
Imports System.Windows.Interactivity
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host

Public Class MouseInControlAction
    Inherits TargetedTriggerAction(Of FrameworkElement)

    ''' <summary>
    ''' Holds TrueActions. It lives in the associated object's trigger list so those actions get
    ''' attached there.
    ''' </summary>
    Private _trueTrigger As New DummyTrigger
    Private _falseTrigger As New DummyTrigger
    ''' <summary>
    ''' Kept so that detach removes the triggers from the same collection they were added to.
    ''' Nothing marks the action as detached.
    ''' </summary>
    Private _associatedObjectTriggers As TriggerCollection

#Region "KeepInRootVisualBounds"
    Public Shared ReadOnly KeepInRootVisualBoundsProperty As DependencyProperty =
      DependencyProperty.Register("KeepInRootVisualBounds", GetType(Boolean), GetType(MouseInControlAction),
        New PropertyMetadata(True, AddressOf OnKeepInRootVisualBoundsChanged))
    Private Shared Sub OnKeepInRootVisualBoundsChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim ctl = DirectCast(o, MouseInControlAction)
        If ctl IsNot Nothing Then
            ctl.OnKeepInRootVisualBoundsChanged(CBool(e.OldValue), CBool(e.NewValue))
        End If
    End Sub

    Protected Overridable Sub OnKeepInRootVisualBoundsChanged(oldValue As Boolean, newValue As Boolean)
    End Sub

    Public Property KeepInRootVisualBounds() As Boolean
        Get
            Return CBool(GetValue(KeepInRootVisualBoundsProperty))
        End Get

        Set(value As Boolean)
            SetValue(KeepInRootVisualBoundsProperty, value)
        End Set
    End Property
#End Region

    Private Sub AddTriggers()
        _associatedObjectTriggers = System.Windows.Interactivity.Interaction.GetTriggers(Me.AssociatedObject)
        ' At the time I tried to add as trigger we just being deserialized by designer and this prevents starting our trigger. 
        ' We will add this dummy trigger later.
        Dispatcher.BeginInvoke(Sub()
                                   ' If detach ran before this queued add, the field is Nothing
                                   ' and the triggers are not added.
                                   If _associatedObjectTriggers Is Nothing Then Return
                                   _associatedObjectTriggers.Add(_trueTrigger)
                                   _associatedObjectTriggers.Add(_falseTrigger)
                               End Sub)
    End Sub

    Public ReadOnly Property TrueActions() As TriggerActionCollection
        Get
            Return _trueTrigger.Actions
        End Get
    End Property

    Public ReadOnly Property FalseActions() As TriggerActionCollection
        Get
            Return _falseTrigger.Actions
        End Get
    End Property

    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        AddTriggers()
    End Sub

    Protected Overrides Sub OnDetaching()
        ' Copied locally because the field is cleared at once, which cancels any still-pending add
        ' while the queued removal keeps its target.
        Dim savedTriggers = _associatedObjectTriggers
        _associatedObjectTriggers = Nothing
        ' At the time I tried to detach triggers we just being deserialized by designer and the following triggers were no at triggers list. Detach them in dispatcher thread.
        If savedTriggers IsNot Nothing Then
            Dispatcher.BeginInvoke(Sub()
                                       savedTriggers.Remove(Me._trueTrigger)
                                       savedTriggers.Remove(Me._falseTrigger)
                                   End Sub)
        End If
        MyBase.OnDetaching()
    End Sub

    Private _service As IApplicationWindow

    Protected Overrides Sub Invoke(parameter As Object)
        ' The service is fetched on the first invoke and reused afterwards.
        If _service Is Nothing Then
            _service = Interop.ServiceManager.GetService(Of IApplicationWindow)()
        End If
        Dim rootVisual As UIElement = Application.Current.RootVisual
        Dim mi = Me.Target.TransformToVisual(rootVisual)
        ' A rectangle of the target's actual size at its own origin, mapped into root visual
        ' coordinates.
        Dim me_real_bounds = mi.TransformBounds(New Rect(0, 0, Me.Target.ActualWidth, Me.Target.ActualHeight))

        ' Only the right and bottom overflow are corrected. Bounds sticking out past the left or
        ' top are left as they are.
        If Me.KeepInRootVisualBounds Then
            If me_real_bounds.Right > rootVisual.RenderSize.Width Then
                ' For example, a root width of 800 and bounds with X 750 and width 100 give Right
                ' 850, so X becomes 700.
                me_real_bounds.X -= (me_real_bounds.Right - rootVisual.RenderSize.Width)
            End If
            If me_real_bounds.Bottom > rootVisual.RenderSize.Height Then
                me_real_bounds.Y -= (me_real_bounds.Bottom - rootVisual.RenderSize.Height)
            End If
        End If
        ' CInt rounds each value to the nearest integer, with halves going to even, so a bounds X
        ' of 10.5 becomes 10.
        If Me._service.IsMouseCursorInRectangle(CInt(me_real_bounds.X), CInt(me_real_bounds.Y), CInt(me_real_bounds.Width), CInt(me_real_bounds.Height)) Then
            Me._trueTrigger.Fire(parameter)
        Else
            _falseTrigger.Fire(parameter)
        End If
    End Sub
End Class
