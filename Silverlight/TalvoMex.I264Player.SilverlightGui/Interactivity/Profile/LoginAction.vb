' Logs in with the bound UserName and Password and routes the result to SuccessActions or
' FailActions. Invoke subscribes OnLoginCompleted to the session manager's LoginProcessCompleted
' event and starts the login. OnLoginCompleted unsubscribes itself and chooses the outcome from
' IsLoggedOn. The two inner triggers are attached directly to the associated object while this
' action is attached.
Imports Newtonsoft.Json
Imports System.Windows
Imports System.Windows.Interactivity
Imports TalvoMex.I264Player.SilverlightGui.Profile

Namespace Interactivity.Profile
Public Class LoginAction
    Inherits TriggerAction(Of FrameworkElement)

    Public Sub New()
        MyBase.New()
    End Sub
    Public Shared ReadOnly PasswordProperty As DependencyProperty = _
DependencyProperty.Register("Password", _
GetType(String), GetType(LoginAction), New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnPasswordChanged))

    ''' <summary>
    ''' Shared callback that forwards the old and new values to an overridable hook, which is empty
    ''' here; OnUserNameChanged works the same way.
    ''' </summary>
    Private Shared Sub OnPasswordChanged(ByVal o As System.Windows.DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim myAction As LoginAction = CType(o, LoginAction)
        If Not myAction Is Nothing Then
            myAction.OnPasswordChanged(CType(e.OldValue, String), CType(e.NewValue, String))
        End If
    End Sub

    Protected Overridable Sub OnPasswordChanged(ByVal oldValue As String, ByVal newValue As String)
    End Sub

    Public Property Password() As String
        Get
            Return CType(GetValue(PasswordProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(PasswordProperty, value)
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

    Private _successActionsTrigger As New DummyTrigger
    Private _failActionsTrigger As New DummyTrigger

    Public Shared ReadOnly UserNameProperty As DependencyProperty = _
        DependencyProperty.Register("UserName", _
        GetType(String), GetType(LoginAction), New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnUserNameChanged))


    Private Shared Sub OnUserNameChanged(ByVal o As System.Windows.DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim myAction As LoginAction = CType(o, LoginAction)
        If Not myAction Is Nothing Then
            myAction.OnUserNameChanged(CType(e.OldValue, String), CType(e.NewValue, String))
        End If
    End Sub

    Protected Overridable Sub OnUserNameChanged(ByVal oldValue As String, ByVal newValue As String)
    End Sub

    Public Property UserName() As String
        Get
            Return CType(GetValue(UserNameProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(UserNameProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Unlike ChangePasswordAction and EnsureLoggedInAction, the inner triggers attach straight to
    ''' the element instead of joining its trigger collection. They detach before the base detaches.
    ''' </summary>
    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        _successActionsTrigger.Attach(Me.AssociatedObject)
        _failActionsTrigger.Attach(Me.AssociatedObject)
    End Sub

    Protected Overrides Sub OnDetaching()
        _successActionsTrigger.Detach()
        _failActionsTrigger.Detach()
        MyBase.OnDetaching()
    End Sub

    ''' <summary>
    ''' Removing by AddressOf matches the delegate added in Invoke, so each login attempt gets one
    ''' callback. On the empty-field path nothing was added, and the removal does nothing.
    ''' </summary>
    Private Sub OnLoginCompleted(sender As Object, e As EventArgs)
        RemoveHandler SessionManager.Instance.LoginProcessCompleted, AddressOf OnLoginCompleted

        If SessionManager.Instance.IsLoggedOn Then
            _successActionsTrigger.Fire()
        Else
            _failActionsTrigger.Fire()
        End If
    End Sub

    Protected Overrides Sub Invoke(parameter As Object)
        ' Empty fields skip the login call but still complete on a later dispatcher pass, so this
        ' path also reports after Invoke returns. The result still comes from IsLoggedOn, so an
        ' existing session fires SuccessActions.
        If String.IsNullOrEmpty(UserName) OrElse String.IsNullOrEmpty(Password) Then
            Me.Dispatcher.BeginInvoke(Sub()
                                          OnLoginCompleted(Me, System.EventArgs.Empty)
                                      End Sub)
            Return
        End If
        ' Subscribed before Login so the completion is seen even if Login raises it before
        ' returning.
        AddHandler SessionManager.Instance.LoginProcessCompleted, AddressOf OnLoginCompleted
        SessionManager.Instance.Login(UserName, Password)
    End Sub
End Class
End Namespace
