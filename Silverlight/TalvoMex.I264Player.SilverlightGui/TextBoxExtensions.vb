' Attached properties that expose a TextBox selection as a bindable string. With
' EnableSelectedTextNotification on, each SelectionChanged copies the selection into SelectedText.
' Setting SelectedText from outside replaces the selected characters in the text and puts the
' caret after them. The private SettingSelectedText flag, kept per TextBox, marks the window in
' which this code is itself rewriting the text, so the selection events that rewrite raises do not
' trigger another replacement.
Imports System
Imports System.Windows
Imports System.Windows.Controls

Public NotInheritable Class TextBoxExtensions

    ''' <summary>
    ''' Private constructor; the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

#Region "SettingSelectedText Attached Property"

    ''' <summary>
    ''' Private re-entrancy flag. It defaults to False and is True only while OnSelectedTextChanged
    ''' rewrites the text.
    ''' </summary>
    Private Shared ReadOnly SettingSelectedTextProperty As DependencyProperty = DependencyProperty.RegisterAttached("SettingSelectedText", GetType(Boolean), GetType(TextBoxExtensions), New PropertyMetadata(False, AddressOf OnSettingSelectedTextChanged))
    Private Shared Sub OnSettingSelectedTextChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        OnSettingSelectedTextChanged(o, CBool(e.OldValue), CBool(e.NewValue))
    End Sub
    ''' <summary>
    ''' No-op; the flag is only read, never reacted to.
    ''' </summary>
    Private Shared Sub OnSettingSelectedTextChanged(ByVal o As DependencyObject, ByVal oldValue As Boolean, ByVal newValue As Boolean)
    End Sub

    Private Shared Function GetSettingSelectedText(ByVal element As DependencyObject) As Boolean
        If element Is Nothing Then Throw New ArgumentNullException("element")
        Return CBool(element.GetValue(SettingSelectedTextProperty))
    End Function

    Private Shared Sub SetSettingSelectedText(ByVal element As DependencyObject, ByVal value As Boolean)
        If element Is Nothing Then Throw New ArgumentNullException("element")
        element.SetValue(SettingSelectedTextProperty, value)
    End Sub

#End Region

#Region "SelectedText Attached Property"

    ''' <summary>
    ''' Defaults to UnsetValue; the change callback runs only when the stored value actually
    ''' changes.
    ''' </summary>
    Public Shared ReadOnly SelectedTextProperty As DependencyProperty = DependencyProperty.RegisterAttached("SelectedText", GetType(String), GetType(TextBoxExtensions), New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnSelectedTextChanged))
    Private Shared Sub OnSelectedTextChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        OnSelectedTextChanged(o, CStr(e.OldValue), CStr(e.NewValue))
    End Sub
    Private Shared Sub OnSelectedTextChanged(ByVal o As DependencyObject, ByVal oldValue As String, ByVal newValue As String)
        ' Exits while a replacement is in progress. That happens when the Text and Select calls
        ' below raise SelectionChanged and OnSelectionChanged writes the interim selection back.
        If GetSettingSelectedText(o) Then Exit Sub
        ' Nothing is treated as empty, so clearing the property deletes the selected characters.
        If newValue Is Nothing Then newValue = String.Empty
        Dim t As TextBox = DirectCast(o, TextBox)
        ' When the value already equals the selection, as after OnSelectionChanged copies it in,
        ' nothing is rewritten.
        If Not String.Equals(newValue, t.SelectedText) Then
            SetSettingSelectedText(o, True)
            Dim oldSelectionStart As Integer = t.SelectionStart
            Dim oldSelectionLength As Integer = t.SelectionLength
            ' Example: Text "hello world" with SelectionStart 6, SelectionLength 5 and newValue
            ' "there" gives "hello " & "there" & "" = "hello there". Select then puts the caret at
            ' 6 + 5 = 11 with nothing selected.
            Dim newText As String = String.Concat(t.Text.Substring(0, oldSelectionStart), newValue, t.Text.Substring(oldSelectionStart + oldSelectionLength))
            t.Text = newText
            t.Select(oldSelectionStart + newValue.Length, 0)
            t.Focus()
            SetSettingSelectedText(o, False)
        End If
    End Sub

    Public Shared Function GetSelectedText(ByVal element As DependencyObject) As String
        If element Is Nothing Then Throw New ArgumentNullException("element")
        Return CStr(element.GetValue(SelectedTextProperty))
    End Function
    Public Shared Sub SetSelectedText(ByVal element As DependencyObject, ByVal value As String)
        If element Is Nothing Then Throw New ArgumentNullException("element")
        element.SetValue(SelectedTextProperty, value)
    End Sub

#End Region

#Region "EnableSelectedTextNotification Attached Property"

    Public Shared ReadOnly EnableSelectedTextNotificationProperty As DependencyProperty = DependencyProperty.RegisterAttached("EnableSelectedTextNotification", GetType(Boolean), GetType(TextBoxExtensions), New PropertyMetadata(False, AddressOf OnEnableSelectedTextNotificationChanged))
    Private Shared Sub OnEnableSelectedTextNotificationChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        OnEnableSelectedTextNotificationChanged(o, CBool(e.OldValue), CBool(e.NewValue))
    End Sub
    Private Shared Sub OnEnableSelectedTextNotificationChanged(ByVal o As DependencyObject, ByVal oldValue As Boolean, ByVal newValue As Boolean)
        Dim t As TextBox
        t = TryCast(o, TextBox)
        ' Only a TextBox has SelectionChanged, so any other element is rejected.
        If t Is Nothing Then Throw New InvalidOperationException("EnableSelectedTextNotification can only be set on a TextBox.")
        If newValue Then
            AddHandler t.SelectionChanged, AddressOf OnSelectionChanged
            ' Seeds SelectedText with the current selection so it is correct before the first
            ' SelectionChanged.
            SetSelectedText(t, t.SelectedText)
        Else
            ' Removes the same shared handler added above, which stops the syncing.
            RemoveHandler t.SelectionChanged, AddressOf OnSelectionChanged
        End If
    End Sub

    Public Shared Function GetEnableSelectedTextNotification(ByVal element As DependencyObject) As Boolean
        If element Is Nothing Then Throw New ArgumentNullException("element")
        Return CBool(element.GetValue(EnableSelectedTextNotificationProperty))
    End Function
    Public Shared Sub SetEnableSelectedTextNotification(ByVal element As DependencyObject, ByVal value As Boolean)
        If element Is Nothing Then Throw New ArgumentNullException("element")
        element.SetValue(EnableSelectedTextNotificationProperty, value)
    End Sub

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Copies the current selection into the attached property on every selection change. It is
    ''' subscribed only while EnableSelectedTextNotification is True.
    ''' </summary>
    Private Shared Sub OnSelectionChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim t As TextBox = DirectCast(sender, TextBox)
        SetSelectedText(t, t.SelectedText)
    End Sub

#End Region

End Class
