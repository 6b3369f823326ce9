' Shows notices from its own NoticeDataSource, which is also its data context, and marks itself
' shown when that source raises NewNotice. IsShownChanged fires only on a real change of IsShown,
' which lets a listening container hide or reveal this control.
Imports System.ComponentModel.Composition
Imports TalvoMex.I264Player.SilverlightGui.Interop
Imports System.Windows.Controls

Partial Public Class AnnouncementContentControl
    Inherits UserControl
    Implements IAnnouncementControlContent

    Private WithEvents _noticeSource As Data.NoticeDataSource

    Public Sub New()
        InitializeComponent()
        _noticeSource = New Data.NoticeDataSource
        Me.DataContext = _noticeSource
    End Sub

    Private _isShown As Boolean
    Public Event IsShownChanged As EventHandler Implements IAnnouncementControlContent.IsShownChanged

    Private Sub _noticeSource_NewNotice(ByVal sender As Object, ByVal e As EventArgs) Handles _noticeSource.NewNotice
        Debug.WriteLine("_noticeSource_NewNotice")
        IsShown = True
    End Sub

    Public Property IsShown As Boolean Implements IAnnouncementControlContent.IsShown
        Get
            Return _isShown
        End Get
        Set(ByVal value As Boolean)
            ' Assigning the current value again raises no event.
            If _isShown = value Then
                Return
            End If
            _isShown = value
            RaiseEvent IsShownChanged(Me, EventArgs.Empty)
        End Set
    End Property
End Class
