<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class LoginControl
    Inherits System.Windows.Controls.UserControl
    
    Friend WithEvents LayoutRoot As System.Windows.Controls.Grid
    
    '''<summary>
    '''LoadingStates 名前要素。
    '''</summary>
    Friend WithEvents LoadingStates As System.Windows.VisualStateGroup
    
    '''<summary>
    '''Normal 名前要素。
    '''</summary>
    Friend WithEvents Normal As System.Windows.VisualState
    
    '''<summary>
    '''Loading 名前要素。
    '''</summary>
    Friend WithEvents Loading As System.Windows.VisualState
    
    '''<summary>
    '''OperationStates 名前要素。
    '''</summary>
    Friend WithEvents OperationStates As System.Windows.VisualStateGroup
    
    '''<summary>
    '''Login 名前要素。
    '''</summary>
    Friend WithEvents Login As System.Windows.VisualState
    
    '''<summary>
    '''Register 名前要素。
    '''</summary>
    Friend WithEvents Register As System.Windows.VisualState
    
    '''<summary>
    '''SelfBinder 名前要素。
    '''</summary>
    Friend WithEvents SelfBinder As System.Windows.Controls.Grid
    
    '''<summary>
    '''MessageLabelLogin 名前要素。
    '''</summary>
    Friend WithEvents MessageLabelLogin As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''MessageLabelRegister 名前要素。
    '''</summary>
    Friend WithEvents MessageLabelRegister As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''LoginInfoContainer 名前要素。
    '''</summary>
    Friend WithEvents LoginInfoContainer As System.Windows.Controls.Grid
    
    '''<summary>
    '''PlaceHolderLabel 名前要素。
    '''</summary>
    Friend WithEvents PlaceHolderLabel As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''PlaceHolderLabel2 名前要素。
    '''</summary>
    Friend WithEvents PlaceHolderLabel2 As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''UserNameTextBox 名前要素。
    '''</summary>
    Friend WithEvents UserNameTextBox As System.Windows.Controls.TextBox
    
    '''<summary>
    '''PasswordTextBox 名前要素。
    '''</summary>
    Friend WithEvents PasswordTextBox As System.Windows.Controls.PasswordBox
    
    '''<summary>
    '''RegisterAdditionalInfoContainer 名前要素。
    '''</summary>
    Friend WithEvents RegisterAdditionalInfoContainer As System.Windows.Controls.Grid
    
    '''<summary>
    '''ConfirmPasswordBox 名前要素。
    '''</summary>
    Friend WithEvents ConfirmPasswordBox As System.Windows.Controls.PasswordBox
    
    '''<summary>
    '''EmailTextBox 名前要素。
    '''</summary>
    Friend WithEvents EmailTextBox As System.Windows.Controls.TextBox
    
    '''<summary>
    '''RegisterErrorMessageTextBox 名前要素。
    '''</summary>
    Friend WithEvents RegisterErrorMessageTextBox As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''stackPanel 名前要素。
    '''</summary>
    Friend WithEvents stackPanel As System.Windows.Controls.StackPanel
    
    '''<summary>
    '''SaveUserNameCheckBox 名前要素。
    '''</summary>
    Friend WithEvents SaveUserNameCheckBox As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''SavePasswordCheckBox 名前要素。
    '''</summary>
    Friend WithEvents SavePasswordCheckBox As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''LoginOperationButtonContainer 名前要素。
    '''</summary>
    Friend WithEvents LoginOperationButtonContainer As System.Windows.Controls.StackPanel
    
    '''<summary>
    '''LoginButton 名前要素。
    '''</summary>
    Friend WithEvents LoginButton As TalvoMex.I264Player.SilverlightGui.Controls.CodeClickableButton
    
    '''<summary>
    '''RegisterButton 名前要素。
    '''</summary>
    Friend WithEvents RegisterButton As System.Windows.Controls.Button
    
    '''<summary>
    '''LoginFailedMessageTextBox 名前要素。
    '''</summary>
    Friend WithEvents LoginFailedMessageTextBox As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''LoadingOverlay 名前要素。
    '''</summary>
    Friend WithEvents LoadingOverlay As System.Windows.Controls.Grid
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        System.Windows.Application.LoadComponent(Me,New System.Uri("/I264Player.SilverlightGui;component/LoginControl.xaml", System.UriKind.Relative))
        Me.LayoutRoot = CType(Me.FindName("LayoutRoot"),System.Windows.Controls.Grid)
        Me.LoadingStates = CType(Me.FindName("LoadingStates"),System.Windows.VisualStateGroup)
        Me.Normal = CType(Me.FindName("Normal"),System.Windows.VisualState)
        Me.Loading = CType(Me.FindName("Loading"),System.Windows.VisualState)
        Me.OperationStates = CType(Me.FindName("OperationStates"),System.Windows.VisualStateGroup)
        Me.Login = CType(Me.FindName("Login"),System.Windows.VisualState)
        Me.Register = CType(Me.FindName("Register"),System.Windows.VisualState)
        Me.SelfBinder = CType(Me.FindName("SelfBinder"),System.Windows.Controls.Grid)
        Me.MessageLabelLogin = CType(Me.FindName("MessageLabelLogin"),System.Windows.Controls.TextBlock)
        Me.MessageLabelRegister = CType(Me.FindName("MessageLabelRegister"),System.Windows.Controls.TextBlock)
        Me.LoginInfoContainer = CType(Me.FindName("LoginInfoContainer"),System.Windows.Controls.Grid)
        Me.PlaceHolderLabel = CType(Me.FindName("PlaceHolderLabel"),System.Windows.Controls.TextBlock)
        Me.PlaceHolderLabel2 = CType(Me.FindName("PlaceHolderLabel2"),System.Windows.Controls.TextBlock)
        Me.UserNameTextBox = CType(Me.FindName("UserNameTextBox"),System.Windows.Controls.TextBox)
        Me.PasswordTextBox = CType(Me.FindName("PasswordTextBox"),System.Windows.Controls.PasswordBox)
        Me.RegisterAdditionalInfoContainer = CType(Me.FindName("RegisterAdditionalInfoContainer"),System.Windows.Controls.Grid)
        Me.ConfirmPasswordBox = CType(Me.FindName("ConfirmPasswordBox"),System.Windows.Controls.PasswordBox)
        Me.EmailTextBox = CType(Me.FindName("EmailTextBox"),System.Windows.Controls.TextBox)
        Me.RegisterErrorMessageTextBox = CType(Me.FindName("RegisterErrorMessageTextBox"),System.Windows.Controls.TextBlock)
        Me.stackPanel = CType(Me.FindName("stackPanel"),System.Windows.Controls.StackPanel)
        Me.SaveUserNameCheckBox = CType(Me.FindName("SaveUserNameCheckBox"),System.Windows.Controls.CheckBox)
        Me.SavePasswordCheckBox = CType(Me.FindName("SavePasswordCheckBox"),System.Windows.Controls.CheckBox)
        Me.LoginOperationButtonContainer = CType(Me.FindName("LoginOperationButtonContainer"),System.Windows.Controls.StackPanel)
        Me.LoginButton = CType(Me.FindName("LoginButton"),TalvoMex.I264Player.SilverlightGui.Controls.CodeClickableButton)
        Me.RegisterButton = CType(Me.FindName("RegisterButton"),System.Windows.Controls.Button)
        Me.LoginFailedMessageTextBox = CType(Me.FindName("LoginFailedMessageTextBox"),System.Windows.Controls.TextBlock)
        Me.LoadingOverlay = CType(Me.FindName("LoadingOverlay"),System.Windows.Controls.Grid)
    End Sub
End Class
