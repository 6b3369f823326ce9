' Plain record for one notice: title, content and posting time.
Namespace Data

Public Class Notice
    Public Property Title As String
    Public Property Content As String
    Public Property PostDate As DateTime
End Class
End Namespace
