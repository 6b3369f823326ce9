' A command that writes clipboard text into its Text property and can execute whenever the
' clipboard holds text. CanExecute reads the clipboard on every call, but nothing here watches the
' clipboard. CanExecuteChanged is raised only when a caller invokes UpdateCanExecute, so bound
' controls refresh only then. OnTextChanged is an empty hook for subclasses.
Imports System.Diagnostics.CodeAnalysis
Imports System.Windows.Input
Imports System.Windows
Imports System.Windows.Markup
Imports System.ComponentModel

Namespace Interactivity.ClipboardCommands
    Public Class PasteCommand
        Inherits DependencyObject
        Implements ICommand
        Public Shared ReadOnly TextProperty As DependencyProperty

        Shared Sub New()
            TextProperty = DependencyProperty.Register("Text", GetType(String), GetType(PasteCommand), New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnTextChanged))
        End Sub

        Private Shared Sub OnTextChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim w As PasteCommand = DirectCast(o, PasteCommand)

            If w IsNot Nothing Then
                w.OnTextChanged(CStr(e.OldValue), CStr(e.NewValue))
            End If
        End Sub

        Protected Overridable Sub OnTextChanged(oldValue As String, newValue As String)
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
            Return Clipboard.ContainsText()
        End Function

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            ' Checked again at execution time because the clipboard may have changed since
            ' CanExecute; with no text on the clipboard, Text is left as it was.
            If Not Clipboard.ContainsText() Then
                Return
            End If

            ' Setting Text goes through the dependency property, so bindings on Text receive the
            ' pasted value.
            Text = Clipboard.GetText()
        End Sub

        Public Sub UpdateCanExecute()
            RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace
