Imports System.Windows.Controls

Partial Public Class DownloadManager
    Inherits UserControl

    ''' <summary>
    ''' Loads the XAML layout; named elements stay unset until this runs.
    ''' </summary>
    Public Sub New()
        ' Required to initialize variables
        InitializeComponent()
    End Sub
End Class
