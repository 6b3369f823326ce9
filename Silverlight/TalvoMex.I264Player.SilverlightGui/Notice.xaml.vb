''' <summary>
''' Code-behind for a XAML view that only loads its markup.
''' </summary>
Public Class Notice
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
