' Plain data holder for a comment: its text, post date and commenter name.
Imports Newtonsoft
Imports System.Windows
Imports System.Windows.Controls

Namespace Data

    Public Class MovieComment
        Public Property Content As String
        Public Property PostDate As Date
        Public Property CommenterName As String

        Public Sub New()
        End Sub
    End Class

End Namespace
