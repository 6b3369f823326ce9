' Code-behind for the loading splash screen, which only loads its markup.
Imports System.Windows.Controls

Partial Public Class LoadingSplashScreen
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
