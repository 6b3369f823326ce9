' Registration form model for Silverlight data binding that holds a user name, password, password
' confirmation and email, checks each against its DataAnnotations attributes, and reports failures
' through INotifyDataErrorInfo. Each property setter passes through SetPropertyAndValidate, which
' validates the single incoming value, records or clears that member's message in _errorFields,
' and only then stores the value and raises PropertyChanged. Validate and ValidatePasswords
' instead run whole-object validation and keep failures whose member name passes a filter. Reset
' and the two force-set commands write backing fields directly, skipping validation, and clear the
' matching errors.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports Microsoft.Expression.Interactivity.Core

Namespace Profile
Public Class RegisterInfoDataModel
    Implements INotifyPropertyChanged
    Implements INotifyDataErrorInfo

    Public Sub New()

    End Sub

    Public Class CustomValidator
        ''' <summary>
        ''' Compares against the Password already stored on the instance being validated. Changing
        ''' Password later does not re-run this check unless ValidatePasswords or Validate is
        ''' called. The failure is tagged with the member name so that Validate can route it to that
        ''' property.
        ''' </summary>
        Public Shared Function ValidateConfirmPassword(ByVal value As Object, ByVal context As ValidationContext) As ValidationResult
            ' Object.Equals tolerates Nothing on either side, so two Nothing values count as a
            ' match. Required rejects that case separately.
            If Object.Equals(value, CType(context.ObjectInstance, RegisterInfoDataModel).Password) Then
                Return ValidationResult.Success
            End If
            Return New ValidationResult(My.Resources.RegisterInfoDataModelResources.ConfirmPasswordDoesntMatch, New String() {context.MemberName})
        End Function
    End Class

    Private _userName As String
    ''' <summary>
    ''' The pattern accepts one or more characters that are not control, separator, symbol or
    ''' punctuation characters. For example, "abc12" passes, but "ab_c" fails because the underscore
    ''' is connector punctuation.
    ''' </summary>
    <Required>
    <Display(Name:="UserName", ResourceType:=GetType(My.Resources.RegisterInfoDataModelResources))>
     <RegularExpression("^[^\p{C}\p{Z}\p{S}\p{P}]+$", ErrorMessageResourceName:="UserNameRegexError", ErrorMessageResourceType:=GetType(My.Resources.RegisterInfoDataModelResources))>
    <StringLength(25)>
    Public Property UserName() As String
        Get
            Return _userName
        End Get
        Set(ByVal value As String)
            SetPropertyAndValidate(Function() UserName, _userName, value)
        End Set
    End Property

    Private _password As String
    <Required>
    <Display(Name:="Password", ResourceType:=GetType(My.Resources.RegisterInfoDataModelResources))>
     <StringLength(25, MinimumLength:=6)>
    Public Property Password() As String
        Get
            Return _password
        End Get
        Set(ByVal value As String)
            SetPropertyAndValidate(Function() Password, _password, value)
        End Set
    End Property

    Private _confirmPassword As String
    <Required>
    <Display(Name:="ConfirmPassword", ResourceType:=GetType(My.Resources.RegisterInfoDataModelResources))>
    <CustomValidation(GetType(CustomValidator), "ValidateConfirmPassword")>
    <StringLength(25, MinimumLength:=6)>
    Public Property ConfirmPassword() As String
        Get
            Return _confirmPassword
        End Get
        Set(ByVal value As String)
            SetPropertyAndValidate(Function() ConfirmPassword, _confirmPassword, value)
        End Set
    End Property

    Private _email As String
    <Required>
    <Display(Name:="Email", ResourceType:=GetType(My.Resources.RegisterInfoDataModelResources))>
    <StringLength(25)>
     <RegularExpression("^.+\@.+\..+$", ErrorMessageResourceName:="EmailInvalid", ErrorMessageResourceType:=GetType(My.Resources.RegisterInfoDataModelResources))>
    Public Property Email() As String
        Get
            Return _email
        End Get
        Set(ByVal value As String)
            SetPropertyAndValidate(Function() Email, _email, value)
        End Set
    End Property

    Public ReadOnly Property LabelMessageResources() As My.Resources.RegisterInfoDataModelResources
        Get
            ' A Static local in an instance property is created on first read and reused for later
            ' reads on the same model instance.
            Static resources As New My.Resources.RegisterInfoDataModelResources
            Return resources
        End Get
    End Property

    Public ReadOnly Property HasErrors() As Boolean Implements INotifyDataErrorInfo.HasErrors
        Get
            ' True while any property has a recorded message, whether it came from a setter,
            ' Validate or ValidatePasswords.
            Return _errorFields.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Writes the fields directly because assigning empty strings through the setters would fail
    ''' Required and throw.
    ''' </summary>
    Public Sub Reset()
        Me._userName = String.Empty
        Me._password = String.Empty
        Me._confirmPassword = String.Empty
        Me._email = String.Empty
        OnPropertyChanged("UserName")
        OnPropertyChanged("Password")
        OnPropertyChanged("ConfirmPassword")
        OnPropertyChanged("Email")
        ' ToList copies the keys first, because ClearError removes entries and changing a
        ' Dictionary while enumerating it throws.
        _errorFields.Keys.ToList.ForEach(AddressOf ClearError)
    End Sub

    Public ReadOnly Property ResetCommand() As System.Windows.Input.ICommand
        Get
            ' Each read builds a new command instance.
            Return New ActionCommand(AddressOf Reset)
        End Get
    End Property

    Public ReadOnly Property ForceSetUserNameCommand() As System.Windows.Input.ICommand
        Get
            ' The parameter is coerced to a string, with Nothing becoming empty. The value is
            ' stored without validation, and the error is cleared before PropertyChanged is
            ' raised. PropertyChanged fires even if the value did not change.
            Return New ActionCommand(Sub(s)
                                         If s Is Nothing Then
                                             s = String.Empty
                                         End If
                                         _userName = CStr(s)
                                         ClearError("UserName")
                                         OnPropertyChanged("UserName")
                                     End Sub)
        End Get
    End Property

    Public ReadOnly Property ForceSetPasswordCommand() As System.Windows.Input.ICommand
        Get
            Return New ActionCommand(Sub(s)
                                         If s Is Nothing Then
                                             s = String.Empty
                                         End If
                                         _password = CStr(s)
                                         ClearError("Password")
                                         OnPropertyChanged("Password")
                                     End Sub)
        End Get
    End Property

    Public Sub Validate()
        Validate(Function(a) True)
    End Sub

    ''' <summary>
    ''' TryValidateObject with validateAllProperties True checks every attribute on every property,
    ''' including the custom confirmation check. This method only records failures and leaves
    ''' existing messages in place for members that now pass.
    ''' </summary>
    Private Sub Validate(memberNamePredicate As Predicate(Of String))
        If memberNamePredicate Is Nothing Then
            Throw New ArgumentNullException("memberNamePredicate", "memberNamePredicate is nothing.")
        End If

        Dim results As New List(Of ValidationResult)
        Dim context As New ValidationContext(Me, Nothing, Nothing)

        If Not Validator.TryValidateObject(Me, context, results, True) Then
            For Each item As ValidationResult In results.Where(Function(r) r IsNot ValidationResult.Success)
                For Each memberName As String In item.MemberNames
                    If memberNamePredicate.Invoke(memberName) Then
                        Me.SetError(memberName, item.ErrorMessage)
                    End If
                Next
            Next
        End If
    End Sub

    Public Sub ValidatePasswords()
        Validate(Function(name As String) name.Equals("Password") OrElse name.Equals("ConfirmPassword"))
    End Sub

    ''' <summary>
    ''' Maps a property name to its one current message, so a later SetError for the same name
    ''' replaces the earlier message.
    ''' </summary>
    Private _errorFields As New Dictionary(Of String, String)

    Private Sub SetError(propertyName As String, errorMessage As String)
        _errorFields(propertyName) = errorMessage
        RaiseEvent ErrorsChanged(Me, New DataErrorsChangedEventArgs(propertyName))
    End Sub

    Private Sub ClearError(propertyName As String)
        If _errorFields.Remove(propertyName) Then
            RaiseEvent ErrorsChanged(Me, New DataErrorsChangedEventArgs(propertyName))
        End If
    End Sub

    Private Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Validates newValue before storing it. On failure, the message is recorded and the exception
    ''' is rethrown, so the stored value keeps its old contents. Because the context's instance is
    ''' Me, the confirmation check sees the currently stored Password.
    ''' </summary>
    Private Sub SetPropertyAndValidate(Of T)(ByVal propertyExpression As System.Linq.Expressions.Expression(Of System.Func(Of T)), ByRef storageVar As T, ByVal newValue As T)
        Debug.Assert(propertyExpression IsNot Nothing, "propertyExpression is nothing.")

        Debug.Assert(newValue IsNot Nothing, "newValue is nothing.")
        Dim propertyName = ExpressionUtils.GetPropertyNameFromExpression(propertyExpression)
        Dim context As New ValidationContext(Me, Nothing, Nothing) With {
             .MemberName = propertyName
        }
        Try
            Validator.ValidateProperty(newValue, context)
            Me.ClearError(propertyName)
        Catch ex As ValidationException
            Dim vr = ex.ValidationResult
            Me.SetError(propertyName, vr.ErrorMessage)
            Throw
        Catch ex As Exception
            Me.SetError(propertyName, ex.Message)
            Throw
        End Try

        ' Setting a property to its current value still re-validates it and can clear its error,
        ' but no PropertyChanged is raised.
        If Object.Equals(storageVar, newValue) Then
            Return
        End If

        storageVar = newValue
        ' does not need to call ClearError here, because it is done in above
        Me.OnPropertyChanged(propertyName)
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event ErrorsChanged(sender As Object, e As System.ComponentModel.DataErrorsChangedEventArgs) Implements System.ComponentModel.INotifyDataErrorInfo.ErrorsChanged

    ''' <summary>
    ''' Returns a one-element array holding the recorded message, or an empty array when the
    ''' property has none.
    ''' </summary>
    Public Function GetErrors(propertyName As String) As System.Collections.IEnumerable Implements INotifyDataErrorInfo.GetErrors
        If _errorFields.ContainsKey(propertyName) Then
            Return New String() {_errorFields(propertyName)}
        End If
        Return New String() {}
    End Function
End Class
End Namespace
