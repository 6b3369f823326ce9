' A command that copies its Text property to the clipboard and can execute only while Text is
' non-empty. CanExecuteChanged is raised from the Text change callback, so bound controls enable
' and disable as Text is set. CutCommand relies on this by clearing Text after copying.
Imports System.Diagnostics.CodeAnalysis
Imports System.Windows.Input
Imports System.ComponentModel
Imports System.Windows

Namespace Interactivity.ClipboardCommands
    Public Class CopyCommand
        Inherits DependencyObject
        Implements ICommand
        Public Shared ReadOnly TextProperty As DependencyProperty

        Shared Sub New()
            TextProperty = DependencyProperty.Register("Text", GetType(String), GetType(CopyCommand), New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnTextChanged))
        End Sub

        Private Shared Sub OnTextChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim w As CopyCommand = DirectCast(o, CopyCommand)

            If w IsNot Nothing Then
                w.OnTextChanged(CStr(e.OldValue), CStr(e.NewValue))
            End If
        End Sub

        Protected Overridable Sub OnTextChanged(oldValue As String, newValue As String)
            ' Raises only when emptiness flips. For example, Nothing to "a" raises, "a" to "ab"
            ' does not, and "a" to "" raises.
            Dim isEmptyChanged = String.IsNullOrEmpty(oldValue) Xor String.IsNullOrEmpty(newValue)
            If isEmptyChanged Then
                RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
            End If
        End Sub

        Public Property Text() As String
            Get
                Return CStr(GetValue(TextProperty))
            End Get
            Set
                SetValue(TextProperty, value)
            End Set
        End Property

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            ' The parameter is ignored; only Text decides.
            Return Not String.IsNullOrEmpty(Text)
        End Function

        Public Overridable Sub Execute(parameter As Object) Implements ICommand.Execute
            Clipboard.SetText(Text)
        End Sub
    End Class
End Namespace
