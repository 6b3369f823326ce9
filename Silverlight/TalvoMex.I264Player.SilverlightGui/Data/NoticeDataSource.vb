' A behavior that downloads notices as soon as it is constructed, keeps the first one, and becomes
' the DataContext of the element it is attached to so bindings can read Notice and HasNotice. The
' download result flows from the DownloadComplete handler into SetNotice, which updates Notice
' through the change notifier and raises NewNotice. Only one download runs at a time, because the
' downloader field is cleared once it succeeds or fails.
Imports System.ComponentModel, System.Windows.Interactivity
Imports System.Windows

Namespace Data

Public Class NoticeDataSource
    Inherits Behavior(Of FrameworkElement)
    Implements INotifyPropertyChanged

    Private _notice As MultiplePropertyChangeNotifier(Of Notice)

    Public Sub New()
        MyBase.New()
        ' HasNotice is derived from Notice, so the notifier is given both getters together with
        ' OnPropertyChanged.
        _notice = New MultiplePropertyChangeNotifier(Of Notice)(Function() Me.Notice, AddressOf OnPropertyChanged, Function() Me.HasNotice)

        ' 自动加载公告信息
        DownloadNoticeAsync()
    End Sub

    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        ' Bindings on the element resolve against this behavior; OnDetaching sets the DataContext
        ' back to Nothing.
        Me.AssociatedObject.DataContext = Me
    End Sub

    Protected Overrides Sub OnDetaching()
        Me.AssociatedObject.DataContext = Nothing
        MyBase.OnDetaching()
    End Sub

    Public Property Notice As Notice
        Get
            Return _notice
        End Get
        Private Set(ByVal value As Notice)
            _notice.Value = value
        End Set
    End Property

    Public ReadOnly Property HasNotice As Boolean
        Get
            Return Notice IsNot Nothing
        End Get
    End Property

    Public Sub DownloadNoticeAsync()
        ' A download still in flight makes later calls return without starting another.
        If _noticeDownloader IsNot Nothing Then Return

        _noticeDownloader = New JsonObjectDownloader(Of IEnumerable(Of Notice))(My.Resources.Urls.Notice)

        _noticeDownloader.Start()
    End Sub

    Private Sub SetNotice(ByVal newNotice As Notice)
        ' When no notice exists and none arrived, nothing is set and no event is raised.
        If Me.Notice Is Nothing AndAlso newNotice Is Nothing Then
            Return
        End If

        Me.Notice = newNotice

        ' A Nothing result still clears an existing notice, but NewNotice fires only for a real
        ' one.
        If newNotice IsNot Nothing Then
            RaiseEvent NewNotice(Me, EventArgs.Empty)
        End If
    End Sub

    Protected Sub OnPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Event NewNotice As EventHandler

    Private WithEvents _noticeDownloader As JsonObjectDownloader(Of IEnumerable(Of Notice))

    Private Sub _noticeDownloader_DownloadComplete(ByVal sender As Object, ByVal e As JsonObjectDownloadCompleteEventArgs(Of IEnumerable(Of Notice))) Handles _noticeDownloader.DownloadComplete
        ' On failure the current notice is kept, and clearing the downloader lets a later
        ' DownloadNoticeAsync retry.
        If e.Exception IsNot Nothing Then
            Debug.Assert(False, e.Exception.ToString)
            _noticeDownloader = Nothing
            Exit Sub
        End If

        ' An empty list gives Nothing through FirstOrDefault, so an earlier notice is cleared.
        SetNotice(e.Object.FirstOrDefault)

        _noticeDownloader = Nothing
    End Sub

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
End Class

End Namespace
