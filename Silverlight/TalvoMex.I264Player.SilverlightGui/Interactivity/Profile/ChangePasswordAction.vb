' Changes the logged-on user's password from a trigger and reports the outcome through three
' action lists. Invoke validates the bound Info model, fires SendingRequestActions, then sends the
' new password in an asynchronous request. A response logs the current user in again with the
' returned string and fires SuccessActions; an error fires FailActions. The three inner triggers
' are added to the associated object's trigger collection on attach and removed on detach, both
' deferred through the dispatcher.
Imports System.Windows
Imports System.Windows.Interactivity
Imports TalvoMex.I264Player.SilverlightGui.Profile

Namespace Interactivity.Profile
Public Class ChangePasswordAction
    Inherits TriggerAction(Of DependencyObject)


    Private _successTrigger As New DummyTrigger
    Private _failTrigger As New DummyTrigger
    Private _sendingRequestTrigger As New DummyTrigger

    Public ReadOnly Property SuccessActions As TriggerActionCollection
        Get
            Return _successTrigger.Actions
        End Get
    End Property

    Public ReadOnly Property FailActions As TriggerActionCollection
        Get
            Return _failTrigger.Actions
        End Get
    End Property

    Public ReadOnly Property SendingRequestActions As TriggerActionCollection
        Get
            Return _sendingRequestTrigger.Actions
        End Get
    End Property

    Public Shared ReadOnly InfoProperty As DependencyProperty = _
        DependencyProperty.Register(
        "Info",
        GetType(RegisterInfoDataModel),
        GetType(ChangePasswordAction),
        New PropertyMetadata(
        DependencyProperty.UnsetValue,
        AddressOf OnInfoChanged))

    ''' <summary>
    ''' Shared callback from the Info metadata. It forwards the old and new values to the
    ''' overridable instance hook, which does nothing here.
    ''' </summary>
    Private Shared Sub OnInfoChanged(o As System.Windows.DependencyObject, e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim self = CType(o, ChangePasswordAction)
        If self IsNot Nothing Then
            self.OnInfoChanged(CType(e.OldValue, RegisterInfoDataModel), CType(e.NewValue, RegisterInfoDataModel))
        End If

    End Sub

    Protected Overridable Sub OnInfoChanged(oldValue As RegisterInfoDataModel, newValue As RegisterInfoDataModel)
    End Sub

    Public Property Info As RegisterInfoDataModel
        Get
            Return DirectCast(GetValue(InfoProperty), RegisterInfoDataModel)
        End Get
        Set(value As RegisterInfoDataModel)
            SetValue(InfoProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Runs password validation on Info and allows the request only when no errors remain. The
    ''' asserts check, in debug builds only, that Info is set and that a user is logged on.
    ''' </summary>
    Private Function CanExecute(parameter) As Boolean
        Debug.Assert(Info IsNot Nothing, "Info is not set!")
        Debug.Assert(SessionManager.Instance.IsLoggedOn, "Not logged in!")
        Info.ValidatePasswords()
        Return Not Info.HasErrors
    End Function

    Protected Overrides Sub Invoke(parameter As Object)
        If Not CanExecute(parameter) Then Return

        _sendingRequestTrigger.Fire()
        ' The response s goes to ForceLogin in the position where RegisterUserAction passes a
        ' session token, and the current user name is kept.
        WebUtils.WebUtils.MakeRequestAsync(My.Resources.Urls.ChangePassword, Info.Password, True).Subscribe(
            Sub(s)
                SessionManager.Instance.ForceLogin(SessionManager.Instance.UserName, s)
                _successTrigger.Fire()
            End Sub,
            Sub(ex)
                Debug.Assert(False, "Failed to change password: " + ex.ToString())
                _failTrigger.Fire()
            End Sub
        )
    End Sub

    Dim _associatedObjectTriggers As TriggerCollection

    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        _associatedObjectTriggers = System.Windows.Interactivity.Interaction.GetTriggers(Me.AssociatedObject)
        ' The adds run on a later dispatcher pass rather than inside this attach call.
        Me.Dispatcher.BeginInvoke(Sub()
                                      _associatedObjectTriggers.Add(_successTrigger)
                                      _associatedObjectTriggers.Add(_failTrigger)
                                      _associatedObjectTriggers.Add(_sendingRequestTrigger)
                                  End Sub)
    End Sub

    Protected Overrides Sub OnDetaching()
        ' Copied before the field is cleared, so the deferred removals still reach the collection
        ' the triggers were added to.
        Dim temp = _associatedObjectTriggers
        _associatedObjectTriggers = Nothing
        Me.Dispatcher.BeginInvoke(
            Sub()
                temp.Remove(_successTrigger)
                temp.Remove(_failTrigger)
                temp.Remove(_sendingRequestTrigger)
            End Sub)
        MyBase.OnDetaching()
    End Sub
End Class
End Namespace
