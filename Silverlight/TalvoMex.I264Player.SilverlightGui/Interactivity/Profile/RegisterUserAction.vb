' Registers a new user from the RegisterInfoDataModel in the element's DataContext and routes the
' result to one of five action lists. Invoke validates the model and fires InfoErrorActions on
' errors; otherwise it posts the model as JSON. OnUploadStringCompleted parses the JSON reply into
' RegisterResult and picks duplicate name, IP restriction, unknown error or success, logging the
' new user in on success. All five inner triggers stay attached to the element for as long as this
' action is.
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.Windows.Interactivity
Imports TalvoMex.I264Player.SilverlightGui.Profile

Namespace Interactivity.Profile
Public Class RegisterUserAction
    Inherits TriggerAction(Of System.Windows.FrameworkElement)

    ''' <summary>
    ''' Shape of the server's JSON reply. An empty or missing ErrorMessage means success, and
    ''' SessionToken is then handed to ForceLogin.
    ''' </summary>
    Public Class RegisterResult
        Public Property ErrorMessage As String
        Public Property SessionToken As String
    End Class

    Public ReadOnly Property SuccessActions As TriggerActionCollection
        Get
            Return _successTriggers.Actions
        End Get
    End Property

    Public ReadOnly Property DuplicatedUserNameActions As TriggerActionCollection
        Get
            Return _duplicatedUserNameTrigger.Actions
        End Get
    End Property

    Public ReadOnly Property UnknownErrorActions As TriggerActionCollection
        Get
            Return _unknownErrorTrigger.Actions
        End Get
    End Property

    Public ReadOnly Property InfoErrorActions As TriggerActionCollection
        Get
            Return _infoErrorTrigger.Actions
        End Get
    End Property

    Public ReadOnly Property IpRestrictionErrorActions As TriggerActionCollection
        Get
            Return _ipRestrictionErrorTrigger.Actions
        End Get
    End Property

    Dim _successTriggers As New DummyTrigger
    Dim _duplicatedUserNameTrigger As New DummyTrigger
    Dim _unknownErrorTrigger As New DummyTrigger
    Dim _infoErrorTrigger As New DummyTrigger
    Dim _ipRestrictionErrorTrigger As New DummyTrigger

    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        _successTriggers.Attach(Me.AssociatedObject)
        _duplicatedUserNameTrigger.Attach(Me.AssociatedObject)
        _unknownErrorTrigger.Attach(Me.AssociatedObject)
        _infoErrorTrigger.Attach(Me.AssociatedObject)
        _ipRestrictionErrorTrigger.Attach(Me.AssociatedObject)
    End Sub

    Protected Overrides Sub OnDetaching()
        _successTriggers.Detach()
        _duplicatedUserNameTrigger.Detach()
        _unknownErrorTrigger.Detach()
        _infoErrorTrigger.Detach()
        _ipRestrictionErrorTrigger.Detach()
        MyBase.OnDetaching()
    End Sub

    Private Sub OnUploadStringCompleted(sender As Object, e As System.Net.UploadStringCompletedEventArgs)
        ' A transport error goes to UnknownErrorActions, the same list as an unrecognised server
        ' message.
        If e.Error IsNot Nothing Then
            Debug.Assert(False, e.Error.ToString())
            _unknownErrorTrigger.Fire()
            Return
        End If

        Dim Result As RegisterResult
        Result = JsonConvert.DeserializeObject(Of RegisterResult)(e.Result)
        If Not String.IsNullOrEmpty(Result.ErrorMessage) Then
            ' The codes are matched exactly and case-sensitively, so any other text, such as a
            ' differently cased "DuplicatedUsername", falls to UnknownErrorActions.
            If Result.ErrorMessage.Equals("DuplicatedUserName") Then
                _duplicatedUserNameTrigger.Fire()
            ElseIf Result.ErrorMessage.Equals("IpRestriction") Then
                _ipRestrictionErrorTrigger.Fire()
            Else
                _unknownErrorTrigger.Fire()
            End If
        Else
            ' DataContext is read again here, so the user name comes from whatever model is bound
            ' when the reply arrives.
            Dim dataModel As RegisterInfoDataModel = AssociatedObject.DataContext
            SessionManager.Instance.ForceLogin(dataModel.UserName, Result.SessionToken, True)
            _successTriggers.Fire()
        End If
    End Sub

    Protected Overrides Sub Invoke(parameter As Object)
        ' DataContext is assigned without a type check, so it must hold a RegisterInfoDataModel.
        Dim dataModel As RegisterInfoDataModel = AssociatedObject.DataContext
        dataModel.Validate()
        If dataModel.HasErrors Then
            _infoErrorTrigger.Fire()
            Return
        End If

        ' A new WebClient is created for each call, each with its own completion handler, so
        ' overlapping registrations each get their own reply.
        Dim webClient As New System.Net.WebClient()
        AddHandler webClient.UploadStringCompleted, AddressOf OnUploadStringCompleted
        webClient.UploadStringAsync(New Uri(My.Resources.Urls.RegisterUser), JsonConvert.SerializeObject(dataModel))
    End Sub
End Class
End Namespace
