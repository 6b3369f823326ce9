Option Strict On
Option Explicit On


<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class ProgrammeListPage3
    Inherits System.Windows.Controls.UserControl

    Friend WithEvents MovieItemSelectionStates As System.Windows.VisualStateGroup

    Friend WithEvents Unselected As System.Windows.VisualState

    Friend WithEvents Selected As System.Windows.VisualState

    Friend WithEvents LayoutRoot As System.Windows.Controls.Grid

    Friend WithEvents ListBox As System.Windows.Controls.ListBox

    Friend WithEvents MovieDetailsContentControl As System.Windows.Controls.ContentControl

    Friend WithEvents dataPager As System.Windows.Controls.DataPager

    Friend WithEvents PlayButtonPanel As PlayButtonPanelControl

    Private _contentLoaded As Boolean

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        System.Windows.Application.LoadComponent(Me, New System.Uri("/I264Player.SilverlightGui;component/Pages/ProgrammeListPage3.xaml", System.UriKind.Relative))
        Me.MovieItemSelectionStates = CType(Me.FindName("MovieItemSelectionStates"), System.Windows.VisualStateGroup)
        Me.Unselected = CType(Me.FindName("Unselected"), System.Windows.VisualState)
        Me.Selected = CType(Me.FindName("Selected"), System.Windows.VisualState)
        Me.LayoutRoot = CType(Me.FindName("LayoutRoot"), System.Windows.Controls.Grid)
        Me.ListBox = CType(Me.FindName("ListBox"), System.Windows.Controls.ListBox)
        Me.MovieDetailsContentControl = CType(Me.FindName("MovieDetailsContentControl"), System.Windows.Controls.ContentControl)
        Me.dataPager = CType(Me.FindName("dataPager"), System.Windows.Controls.DataPager)
        Me.PlayButtonPanel = CType(Me.FindName("PlayButtonPanel"), PlayButtonPanelControl)
    End Sub
End Class
