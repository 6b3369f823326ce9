''' <summary>
''' Code-behind whose constructor only loads the page's XAML-defined controls.
''' </summary>
Public Class ControlTestPage
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
