' Makes sure a session is logged on before follow-up actions run, showing the login UI if needed.
' When a session exists, Invoke fires SuccessActions at once; when Enabled is False, it fires
' FailActions at once. Otherwise it passes LoginReason and CancelButtonText to LoginUIManager,
' subscribes a one-shot handler to its NotifyHide event and shows the login UI. When that UI
' hides, the session state picks success or failure. The two inner triggers are placed into, and
' removed from, the associated object's trigger collection through the dispatcher.
Imports Microsoft.Expression.Interactivity.Core
Imports TalvoMex.I264Player.SilverlightGui.Profile
Imports System.Windows
Imports System.Windows.Interactivity

Namespace Interactivity.Profile
Public Class EnsureLoggedInAction
    Inherits TriggerAction(Of DependencyObject)

    Public Sub New()
        MyBase.New()
    End Sub
    Public Shared ReadOnly LoginReasonProperty As DependencyProperty = _
DependencyProperty.Register("LoginReason", _
GetType(String), GetType(EnsureLoggedInAction), New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnLoginReasonChanged))


    ''' <summary>
    ''' Each shared callback like this one forwards a property change to an overridable instance
    ''' hook; the hooks are empty here.
    ''' </summary>
    Private Shared Sub OnEnabledChanged(ByVal o As System.Windows.DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim myAction As EnsureLoggedInAction = CType(o, EnsureLoggedInAction)
        If Not myAction Is Nothing Then
            myAction.OnEnabledChanged(CType(e.OldValue, Boolean), CType(e.NewValue, Boolean))
        End If
    End Sub

    Protected Overridable Sub OnEnabledChanged(ByVal oldValue As Boolean, ByVal newValue As Boolean)
    End Sub

    ''' <summary>
    ''' Defaults to True (see EnabledProperty), so the login UI is offered unless Enabled is
    ''' explicitly turned off.
    ''' </summary>
    Public Property Enabled() As Boolean
        Get
            Return CType(GetValue(EnabledProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(EnabledProperty, value)
        End Set
    End Property

    Private Shared Sub OnCancelButtonTextChanged(ByVal o As System.Windows.DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim myAction As EnsureLoggedInAction = CType(o, EnsureLoggedInAction)
        If Not myAction Is Nothing Then
            myAction.OnCancelButtonTextChanged(CType(e.OldValue, String), CType(e.NewValue, String))
        End If
    End Sub

    Protected Overridable Sub OnCancelButtonTextChanged(ByVal oldValue As String, ByVal newValue As String)
    End Sub

    Public Property CancelButtonText() As String
        Get
            Return CType(GetValue(CancelButtonTextProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(CancelButtonTextProperty, value)
        End Set
    End Property

    Private Shared Sub OnLoginReasonChanged(ByVal o As System.Windows.DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim myAction As EnsureLoggedInAction = CType(o, EnsureLoggedInAction)
        If Not myAction Is Nothing Then
            myAction.OnLoginReasonChanged(CType(e.OldValue, String), CType(e.NewValue, String))
        End If
    End Sub

    Protected Overridable Sub OnLoginReasonChanged(ByVal oldValue As String, ByVal newValue As String)
    End Sub

    Public Property LoginReason() As String
        Get
            Return CType(GetValue(LoginReasonProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(LoginReasonProperty, value)
        End Set
    End Property

    Public ReadOnly Property SuccessActions As TriggerActionCollection
        Get
            Return _successActionsTrigger.Actions
        End Get
    End Property

    Public ReadOnly Property FailActions As TriggerActionCollection
        Get
            Return _failActionsTrigger.Actions
        End Get
    End Property

    Private Sub AddTriggers()
        ' The collection is kept in a field so OnDetaching removes the triggers from the same
        ' collection. The adds run on a later dispatcher pass rather than inside the attach call.
        _associatedObjectTriggers = System.Windows.Interactivity.Interaction.GetTriggers(Me.AssociatedObject)
        Me.Dispatcher.BeginInvoke(Sub()
                                      _associatedObjectTriggers.Add(_successActionsTrigger)
                                      _associatedObjectTriggers.Add(_failActionsTrigger)
                                  End Sub)
    End Sub

    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        AddTriggers()
    End Sub

    Protected Overrides Sub OnDetaching()
        ' The local copy keeps the deferred removals working after the field is cleared.
        Dim temp = _associatedObjectTriggers
        _associatedObjectTriggers = Nothing
        Me.Dispatcher.BeginInvoke(Sub()
                                      temp.Remove(_successActionsTrigger)
                                      temp.Remove(_failActionsTrigger)
                                  End Sub)
        MyBase.OnDetaching()
    End Sub


    ''' <summary>
    ''' An existing session wins over Enabled: success fires even when Enabled is False.
    ''' </summary>
    Protected Overrides Sub Invoke(parameter As Object)
        If (SessionManager.Instance.IsLoggedOn) Then
            _successActionsTrigger.Fire(Nothing)
        ElseIf Not Enabled Then
            _failActionsTrigger.Fire(Nothing)
        Else
            ' Set on the shared LoginUIManager before ShowLoginUI so they are in place when the UI
            ' appears. Every caller writes these same values, so the latest Invoke decides them.
            LoginUIManager.LoginReason = LoginReason
            LoginUIManager.CancelButtonText = CancelButtonText
            ' The lambda receives the handler it builds as self, so the handler can unsubscribe
            ' itself on the first NotifyHide and fire exactly one of the two outcomes per prompt.
            ' Example: the user closes the login UI without logging in, IsLoggedOn is False, and
            ' FailActions run.
            AddHandler LoginUIManager.NotifyHide, FixedPoint.Create(Of EventHandler)(
                Function(self)
                    Return Sub()
                               RemoveHandler LoginUIManager.NotifyHide, self
                               If SessionManager.Instance.IsLoggedOn Then
                                   _successActionsTrigger.Fire(Nothing)
                               Else
                                   _failActionsTrigger.Fire(Nothing)
                               End If
                           End Sub
                End Function)
            LoginUIManager.ShowLoginUI()
        End If
    End Sub

    Private _associatedObjectTriggers As TriggerCollection
    ''' <summary>
    ''' Neither trigger is attached directly; AddTriggers puts each one into the associated object's
    ''' trigger collection.
    ''' </summary>
    Private _successActionsTrigger As New DummyTrigger
    Private _failActionsTrigger As New DummyTrigger

    Public Shared ReadOnly CancelButtonTextProperty As DependencyProperty = _
 DependencyProperty.Register("CancelButtonText", _
 GetType(String), GetType(EnsureLoggedInAction), New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnCancelButtonTextChanged))

    Public Shared ReadOnly EnabledProperty As DependencyProperty = _
 DependencyProperty.Register("Enabled", _
 GetType(Boolean), GetType(EnsureLoggedInAction), New PropertyMetadata(True, AddressOf OnEnabledChanged))
End Class
End Namespace
