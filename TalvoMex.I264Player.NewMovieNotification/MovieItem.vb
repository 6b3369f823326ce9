''' <summary>
''' A movie of the catalogue's newest list: its name and when it was added (Unix time, seconds).
''' </summary>
Public Class MovieItem
    Public Property Name As String
    Public Property Timestamp As Long
End Class
