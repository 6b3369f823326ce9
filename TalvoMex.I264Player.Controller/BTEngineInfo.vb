' A diagnostic form that lists the torrents of UdtBitTorrentMediaReceiver and shows a grid of
' peers for the selected one. The selected TorrentManager is kept in the grid's Tag. Its
' PeerConnected and PeerDisconnected events rebuild the grid's list of PeerIdWrapper rows, while a
' timer refreshes the shown values and the window title. BTEngineInfoRemoteHost runs the form on
' its own STA background thread and shows it on each Invoke, and a user close only hides it.
Imports TalvoMex.I264Player.MediaReceiver
Imports MonoTorrent.Client

Public Class BTEngineInfo

    ''' <summary>
    ''' Exposes one MonoTorrent peer as string and flag properties that the grid shows as columns.
    ''' Each getter reads the peer live, so a refresh shows current values.
    ''' </summary>
    Private Class PeerIdWrapper
        Private _id As PeerId

        Public Sub New(id As PeerId)
            Me._id = id
        End Sub

        Public ReadOnly Property Uri() As String
            Get
                Return _id.Uri.ToString()
            End Get
        End Property

        Public ReadOnly Property C_() As String
            Get
                ' PercentComplete runs from 0 to 100, so it is scaled to a fraction for the P0
                ' format. For example, 57.3 becomes 0.573 and shows as 57 percent.
                Return (_id.BitField.PercentComplete / 100).ToString("P0")
            End Get
        End Property

        Public ReadOnly Property U_S() As String
            Get
                ' Integer division by 1024 truncates, so 5000 bytes per second shows as 4 KB/s.
                Return String.Format("{0} KB/s", _id.Monitor.UploadSpeed \ 1024)
            End Get
        End Property

        Public ReadOnly Property D_S() As String
            Get
                Return String.Format("{0} KB/s", _id.Monitor.DownloadSpeed \ 1024)
            End Get
        End Property

        Public ReadOnly Property Uploaded() As String
            Get
                ' Counts payload and protocol bytes together.
                Return String.Format("{0} KB", (_id.Monitor.DataBytesUploaded + _id.Monitor.ProtocolBytesUploaded) \ 1024)
            End Get
        End Property

        Public ReadOnly Property Downloaded() As String
            Get
                Return String.Format("{0} KB", (_id.Monitor.DataBytesDownloaded + _id.Monitor.ProtocolBytesDownloaded) \ 1024)
            End Get
        End Property

        Public ReadOnly Property Encryption() As String
            Get
                If _id.Encryptor Is Nothing Then
                    Return ""
                End If
                ' Shows the encryptor's type name with Encryption removed, or an empty string when
                ' the peer has no encryptor.
                Return _id.Encryptor.GetType().Name.Replace("Encryption", "")
            End Get
        End Property

        Public ReadOnly Property AC() As Boolean
            Get
                Return _id.AmChoking
            End Get
        End Property

        Public ReadOnly Property AI() As Boolean
            Get
                Return _id.AmInterested
            End Get
        End Property

        Public ReadOnly Property IC() As Boolean
            Get
                Return _id.IsChoking
            End Get
        End Property

        Public ReadOnly Property II() As Boolean
            Get
                Return _id.IsInterested
            End Get
        End Property

        Public ReadOnly Property AmRequestingPieces As Integer
            Get
                Return _id.AmRequestingPiecesCount
            End Get
        End Property
    End Class

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer1.Tick
        If Not Me.Visible Then
            Return
        End If

        If Me.DataGridView1.DataSource IsNot Nothing Then
            ' Refreshing the currency manager makes the grid re-read the wrapper properties of its
            ' existing rows without rebuilding the list. The title then shows state, progress, and
            ' upload and download speeds in KB/s.
            CType(Me.DataGridView1.BindingContext(Me.DataGridView1.DataSource), CurrencyManager).Refresh()
            Dim manager = CType(DataGridView1.Tag, TorrentManager)
            Me.Text = String.Format("{2} {3:N0}% U:{0:N2}KB/S D:{1:N2}KB/S", manager.Monitor.UploadSpeed / 1024.0, manager.Monitor.DownloadSpeed / 1024.0, manager.State.ToString(), manager.Progress)
        End If
    End Sub

    Private Sub BTEngineInfo_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' A user close is cancelled and the form only hidden, so the same form and thread can be
        ' shown again. Any other close unhooks the peer events of the selected manager.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Hide()
        ElseIf DataGridView1.Tag IsNot Nothing Then
            Dim tmc = CType(DataGridView1.Tag, TorrentManager)
            RemoveHandler tmc.PeerConnected, AddressOf RefreshDataGrid
            RemoveHandler tmc.PeerDisconnected, AddressOf RefreshDataGrid
        End If
        Timer1.Enabled = False
    End Sub

    Private Sub BTEngineInfo_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.VisibleChanged
        ' The timer runs only while the form is visible. The torrent list is rebound on each show
        ' to pick up the current torrents.
        Timer1.Enabled = Me.Visible
        If Me.Visible Then
            Me.lstTorrents.DataSource = UdtBitTorrentMediaReceiver.Torrents
        End If
    End Sub

    Private Sub LstTorrents_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstTorrents.SelectedIndexChanged
        ' Unhooks the previously selected manager before the Tag is replaced, so only one
        ' manager's peer events refresh the grid.
        If Me.DataGridView1.DataSource IsNot Nothing Then
            Dim previousManager = CType(Me.DataGridView1.Tag, TorrentManager)
            RemoveHandler previousManager.PeerConnected, AddressOf RefreshDataGrid
            RemoveHandler previousManager.PeerDisconnected, AddressOf RefreshDataGrid
        End If

        If lstTorrents.SelectedIndex = -1 Then
            DataGridView1.Tag = Nothing
        Else
            Dim selectedManager = CType(lstTorrents.SelectedItem, TorrentManager)
            DataGridView1.Tag = selectedManager
            AddHandler selectedManager.PeerConnected, AddressOf RefreshDataGrid
            AddHandler selectedManager.PeerDisconnected, AddressOf RefreshDataGrid
        End If

        ' Rebuilds the grid at once instead of waiting for the next peer event.
        RefreshDataGrid(lstTorrents, EventArgs.Empty)
    End Sub

    Private Sub RefreshDataGrid(ByVal sender As Object, ByVal e As EventArgs)
        ' Peer events can arrive off the UI thread, so the call is re-posted synchronously to the
        ' form's thread before any control is touched.
        If InvokeRequired Then
            Invoke(New EventHandler(AddressOf Me.RefreshDataGrid), sender, e)
            Return
        End If

        If Not Me.Visible Then
            Return
        End If

        If DataGridView1.Tag IsNot Nothing Then
            Dim manager = CType(Me.DataGridView1.Tag, TorrentManager)
            ' Each refresh replaces the data source with a new list of wrappers over the manager's
            ' current peers.
            Me.DataGridView1.DataSource = manager.GetPeers().ConvertAll(Of PeerIdWrapper)(Function(m) New PeerIdWrapper(m))
        Else
            DataGridView1.DataSource = Nothing
        End If
    End Sub
End Class

Public Class BTEngineInfoRemoteHost
    Inherits Common.RemoteInvokerBase

    Private Shared _uiThreadStartedEvent As New Threading.ManualResetEvent(False)

    Private Shared _uiThread As Threading.Thread
    Private Shared _form As BTEngineInfo

    ''' <summary>
    ''' Body of the form's thread. It runs the message loop until the form closes, then resets the
    ''' shared state so the next Invoke starts a fresh thread and form.
    ''' </summary>
    Private Shared Sub UIThread(state As Object)
        Application.EnableVisualStyles()

        _form = New BTEngineInfo()
        Using _form
            AddHandler _form.Load, AddressOf OnFormLoad

            Application.Run(_form)
        End Using

        _uiThreadStartedEvent.Reset()
        _uiThread = Nothing
        _form = Nothing

        Application.ExitThread()
    End Sub

    ''' <summary>
    ''' Starts the form's UI thread on first use and shows the form, also after the user has hidden
    ''' it.
    ''' </summary>
    Public Overrides Sub Invoke(state As Object)
        SyncLock _uiThreadStartedEvent
            If _uiThread Is Nothing Then
                _uiThread = New Threading.Thread(AddressOf UIThread)
                _uiThread.IsBackground = True
                _uiThread.SetApartmentState(Threading.ApartmentState.STA)
                _uiThread.Start()
            End If
        End SyncLock

        ' Waits for the form's Load handler to set the event, so _form exists and has a handle
        ' before BeginInvoke is called on it.
        _uiThreadStartedEvent.WaitOne()
        _form.BeginInvoke(New MethodInvoker(Sub()
                                                _form.Show()
                                                _form.Activate()
                                            End Sub))
    End Sub

    Private Shared Sub OnFormLoad(ByVal sender As Object, ByVal e As EventArgs)
        _uiThreadStartedEvent.[Set]()
        Return
    End Sub
End Class
