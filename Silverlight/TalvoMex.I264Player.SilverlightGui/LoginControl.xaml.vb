' User control showing a login message and a cancel button, whose message and label are dependency
' properties bound through SelfBinder. When loaded, it takes a one-time reason and cancel text
' from Profile.LoginUIManager and clears them there, so a later load does not reuse them. Property
' changes are routed from static callbacks to overridable instance hooks, which are empty here.
Imports System.Windows

Partial Public Class LoginControl

#Region "Fields"
    ''' <summary>
    ''' The default label comes from the resources, and ClearValue in the Loaded handler falls back
    ''' to it.
    ''' </summary>
    Public Shared ReadOnly CancelButtonLabelProperty As DependencyProperty = DependencyProperty.Register("CancelButtonLabel", GetType(String), GetType(LoginControl), New PropertyMetadata(My.Resources.LoginControlResources.Button_CancelLogin, AddressOf OnCancelButtonLabelChanged))

    Public Shared ReadOnly MessageProperty As DependencyProperty = DependencyProperty.Register("Message", GetType(String), GetType(LoginControl), New PropertyMetadata(Nothing, AddressOf OnMessageChanged))
#End Region

#Region "Construction"
    Public Sub New()
        InitializeComponent()
        ' Bindings inside SelfBinder resolve against this control, so they see Message and
        ' CancelButtonLabel.
        SelfBinder.DataContext = Me
    End Sub
#End Region

#Region "Dependency Property Changed Callback"
    ''' <summary>
    ''' Casts the sender to LoginControl and passes the old and new values to the instance hook, so
    ''' subclasses can react without registering callbacks.
    ''' </summary>
    Private Shared Sub OnMessageChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim target = DirectCast(o, LoginControl)
        If target IsNot Nothing Then
            target.OnMessageChanged(CStr(e.OldValue), CStr(e.NewValue))
        End If
    End Sub

    Private Shared Sub OnCancelButtonLabelChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim target = DirectCast(o, LoginControl)
        If target IsNot Nothing Then
            target.OnCancelButtonLabelChanged(CStr(e.OldValue), CStr(e.NewValue))
        End If
    End Sub
#End Region

#Region "Dependency Property"
    Public Property Message As String
        Get
            Return CStr(GetValue(MessageProperty))
        End Get
        Set(ByVal Value As String)
            SetValue(MessageProperty, Value)
        End Set
    End Property
    Public Property CancelButtonLabel As String
        Get
            Return CStr(GetValue(CancelButtonLabelProperty))
        End Get
        Set(ByVal Value As String)
            SetValue(CancelButtonLabelProperty, Value)
        End Set
    End Property
#End Region

#Region "Dependency Property Changed"
    Protected Overridable Sub OnMessageChanged(ByVal oldValue As String, ByVal newValue As String)
    End Sub

    Protected Overridable Sub OnCancelButtonLabelChanged(ByVal oldValue As String, ByVal newValue As String)
    End Sub
#End Region

#Region "Events Handlers"
    Private Sub LoginControl_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Message = Profile.LoginUIManager.LoginReason
        Profile.LoginUIManager.LoginReason = Nothing
        ' Empty or whitespace-only text keeps the resource label; otherwise the custom text is
        ' used once and then reset.
        If Not String.IsNullOrWhiteSpace(Profile.LoginUIManager.CancelButtonText) Then
            CancelButtonLabel = Profile.LoginUIManager.CancelButtonText
            Profile.LoginUIManager.CancelButtonText = Nothing
        Else
            Me.ClearValue(CancelButtonLabelProperty)
        End If
    End Sub
#End Region
End Class
