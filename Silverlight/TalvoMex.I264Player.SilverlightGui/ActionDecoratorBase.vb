Imports System.Windows.Interactivity
Imports System.Windows
Imports System.Windows.Markup

''' <summary>
''' Provides a bare bones set of functionality for handling actions safely
''' </summary>
<ContentProperty("Actions")> _
Public MustInherit Class ActionDecoratorBase(Of T As DependencyObject)
    Inherits TriggerAction(Of T)

    ''' <summary>
    ''' The actions run through an internal trigger, so the constructor does not need to set
    ''' anything up.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Gets the set of actions to be invoked.
    ''' </summary>
    Public Overridable ReadOnly Property Actions() As TriggerActionCollection
        Get
            ' Actions added here belong to the internal trigger and run only through
            ' InvokeActions.
            Return _dummyTrigger.Actions
        End Get
    End Property

    ''' <summary>
    ''' Gets the object that actions should target.
    ''' </summary>
    Protected Overridable ReadOnly Property AssociatedObjectForActions() As DependencyObject
        Get
            Return MyBase.AssociatedObject
        End Get
    End Property

    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
    End Sub

    Protected Overrides Sub OnDetaching()
        ' The trigger is attached only on first invoke, so an action that never fired has nothing
        ' to detach.
        If _dummyTrigger.IsAttached Then
            ' Detach trigger if not already detached
            _dummyTrigger.Detach()
        End If

        MyBase.OnDetaching()
    End Sub

    ''' <summary>
    ''' Invokes all the actions in this collection, respecting exceptions and canceling of actions.
    ''' </summary>
    ''' <param name="parameter">The parameter passed to the actions</param>
    Protected Sub InvokeActions(ByVal parameter As Object)
        ' Attaching lazily reads AssociatedObjectForActions at invoke time rather than in
        ' OnAttached, so an override can return a target that exists only later.
        If Not _dummyTrigger.IsAttached Then
            ' Attach a dummy trigger, the sole purpose of which is to simulate behavior of System.Windows.Interactivity:Interaction.Behaviors attached property
            _dummyTrigger.Attach(AssociatedObjectForActions)
        End If

        _dummyTrigger.Fire(parameter)
    End Sub

    Protected Overrides Sub Invoke(ByVal parameter As Object)
        InvokeActions(parameter)
    End Sub

    Private _dummyTrigger As DummyTrigger = New DummyTrigger()
End Class
