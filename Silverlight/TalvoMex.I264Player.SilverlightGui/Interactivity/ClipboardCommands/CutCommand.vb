' Copies Text to the clipboard as CopyCommand does, then clears Text, which disables the command.
Imports System.Windows

Namespace Interactivity.ClipboardCommands
    Public Class CutCommand
        Inherits CopyCommand
        Public Sub New()
        End Sub

        Public Overrides Sub Execute(parameter As Object)
            MyBase.Execute(parameter)
            Me.Text = String.Empty
        End Sub
    End Class
End Namespace
