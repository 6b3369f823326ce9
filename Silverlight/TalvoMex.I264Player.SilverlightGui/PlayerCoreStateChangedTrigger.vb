' Fires its actions when the player core view model reports a state change that matches optional
' filters. OldState and NewState are nullable dependency properties, and a filter left as Nothing
' matches any state. The view model is imported through composition queued on the dispatcher after
' attachment. Assigning it to the WithEvents field subscribes to StateChanged. The triggered
' actions receive the change event arguments as their parameter.
Imports System.Windows
Imports System.Windows.Interactivity
Imports TalvoMex.I264Player.Silverlight.InteropContracts
Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Public Class PlayerCoreStateChangedTrigger
    Inherits TriggerBase(Of DependencyObject)
    Public Shared ReadOnly OldStateProperty As DependencyProperty = DependencyProperty.Register(
        "OldState",
        GetType(PlayerState?),
        GetType(PlayerCoreStateChangedTrigger),
        New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnOldStateChanged))

    ''' <summary>
    ''' Shared change callbacks cast the sender and forward old and new values to the overridable
    ''' instance hooks, which do nothing by default.
    ''' </summary>
    Private Shared Sub OnNewStateChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim trigger As PlayerCoreStateChangedTrigger = DirectCast(o, PlayerCoreStateChangedTrigger)
        If trigger IsNot Nothing Then
            trigger.OnNewStateChanged(CType(e.OldValue, PlayerState?), CType(e.NewValue, PlayerState?))
        End If
    End Sub

    Protected Overridable Sub OnNewStateChanged(ByVal oldValue As PlayerState?, ByVal newValue As PlayerState?)
    End Sub


    Public Shared ReadOnly NewStateProperty As DependencyProperty = DependencyProperty.Register(
        "NewState",
        GetType(Nullable(Of PlayerState)),
        GetType(PlayerCoreStateChangedTrigger),
        New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnNewStateChanged))

    Public Property NewState() As PlayerState?
        Get
            Return GetValue(NewStateProperty)
        End Get
        Set(ByVal value As PlayerState?)
            SetValue(NewStateProperty, value)
        End Set
    End Property


    Private Shared Sub OnOldStateChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim trigger As PlayerCoreStateChangedTrigger = DirectCast(o, PlayerCoreStateChangedTrigger)
        If trigger IsNot Nothing Then
            trigger.OnOldStateChanged(CType(e.OldValue, PlayerState?), CType(e.NewValue, PlayerState?))
        End If
    End Sub

    Protected Overridable Sub OnOldStateChanged(ByVal oldValue As PlayerState?, ByVal newValue As PlayerState?)
    End Sub

    Public Property OldState() As PlayerState?
        Get
            Return GetValue(OldStateProperty)
        End Get
        Set(ByVal value As PlayerState?)
            SetValue(OldStateProperty, value)
        End Set
    End Property


    Private WithEvents _viewModel As PlayerCoreViewModelBehavior

    <Import()>
    Public Property ViewModel() As PlayerCoreViewModelBehavior
        Get
            Return _viewModel
        End Get
        Set(ByVal value As PlayerCoreViewModelBehavior)
            _viewModel = value
        End Set
    End Property

    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        ' Composition is deferred to the dispatcher and skipped when ViewModel was already
        ' supplied, for example by an earlier attach.
        Me.Dispatcher.BeginInvoke(Sub()
                                      If _viewModel Is Nothing Then
                                          CompositionManager.SatisfyImports(Me)
                                      End If
                                  End Sub)

    End Sub

    Private Sub _viewModel_StateChanged(ByVal sender As System.Object, ByVal e As PlayerCoreStateChangedEventArgs) Handles _viewModel.StateChanged
        ' The StateChanged subscription outlives detaching, so events arriving without an
        ' associated object are ignored.
        If AssociatedObject Is Nothing Then
            Return
        End If
        ' Both filters must pass. With OldState Nothing and NewState set to some state S, a change
        ' from any state into S fires and a change into any other state does not. With both
        ' filters Nothing, every change fires.
        If (OldState Is Nothing OrElse OldState.Value = e.OldState) AndAlso (NewState Is Nothing OrElse NewState.Value = e.NewState) Then
            InvokeActions(e)
        End If
    End Sub

End Class
