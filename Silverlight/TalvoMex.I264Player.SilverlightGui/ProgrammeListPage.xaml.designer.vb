Option Strict On
Option Explicit On


<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class ProgrammeListPage
    Inherits System.Windows.Controls.UserControl

    Friend WithEvents MovieItemSelectionStates As System.Windows.VisualStateGroup

    Friend WithEvents Unselected As System.Windows.VisualState

    Friend WithEvents Selected As System.Windows.VisualState

    Friend WithEvents LayoutRoot As System.Windows.Controls.Grid

    Friend WithEvents ListTitleTextBlock As System.Windows.Controls.TextBlock

    Friend WithEvents ListBox As System.Windows.Controls.ListBox

    Friend WithEvents dataPager As System.Windows.Controls.DataPager

    Friend WithEvents PlayButtonPanel As System.Windows.Controls.StackPanel

    Friend WithEvents EpisodeSelectionComboBox As System.Windows.Controls.ComboBox

    Friend WithEvents AddedSuccessfullyLabelTextBox As System.Windows.Controls.TextBlock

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
        System.Windows.Application.LoadComponent(Me, New System.Uri("/I264Player.SilverlightGui;component/Pages/ProgrammeListPage.xaml", System.UriKind.Relative))
        Me.MovieItemSelectionStates = CType(Me.FindName("MovieItemSelectionStates"), System.Windows.VisualStateGroup)
        Me.Unselected = CType(Me.FindName("Unselected"), System.Windows.VisualState)
        Me.Selected = CType(Me.FindName("Selected"), System.Windows.VisualState)
        Me.LayoutRoot = CType(Me.FindName("LayoutRoot"), System.Windows.Controls.Grid)
        Me.ListTitleTextBlock = CType(Me.FindName("ListTitleTextBlock"), System.Windows.Controls.TextBlock)
        Me.ListBox = CType(Me.FindName("ListBox"), System.Windows.Controls.ListBox)
        Me.dataPager = CType(Me.FindName("dataPager"), System.Windows.Controls.DataPager)
        Me.PlayButtonPanel = CType(Me.FindName("PlayButtonPanel"), System.Windows.Controls.StackPanel)
        Me.EpisodeSelectionComboBox = CType(Me.FindName("EpisodeSelectionComboBox"), System.Windows.Controls.ComboBox)
        Me.AddedSuccessfullyLabelTextBox = CType(Me.FindName("AddedSuccessfullyLabelTextBox"), System.Windows.Controls.TextBlock)
    End Sub
End Class
