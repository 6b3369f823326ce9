' Drives playback for the player: it turns URLs into play list items, builds a remote media data
' receiver and a media host for the chosen item, and opens the player core once data and the ad
' are ready. Play and Stop only queue work on the thread pool; Open and DoStop run there and are
' serialized by _openLock, and the _shouldStop flag decides whether a queued stop still applies.
' Each Open disposes the previous preloader, host and receiver before creating new ones. For items
' that are not local or resumed, the core opens only when both the preloader and the ad wrapper
' report completion. Configuration is reloaded into _config whenever it changes, and
' DelayedInitialization must run before playback because it creates the core and the ad wrapper.
Imports System.IO
Imports System.Runtime.Remoting
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.ApplicationServices
Imports TalvoMex.I264Player.Common.Configuration
Imports TalvoMex.I264Player.Common.Interfaces.Components
Imports TalvoMex.I264Player.Common.Interfaces
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Diagnostics
Imports TalvoMex.I264Player.MediaHost
Imports TalvoMex.I264Player.Remoting
Imports TalvoMex.I264Player.Services
Imports TalvoMex.I264Player.MediaReceiver

Partial Public Class DefaultController
    Inherits PlayerComponentBase
    Implements IPlayerController

    ''' <summary>
    ''' Loads the configuration immediately so _config is set once construction ends; later updates
    ''' replace it through the same handler.
    ''' </summary>
    Public Sub New()
        AddHandler ConfigurationManager.ConfigurationUpdated, AddressOf OnConfigurationUpdated
        OnConfigurationUpdated(Nothing, EventArgs.Empty)
    End Sub

    Public Event StartupNextInstance As EventHandler(Of StartupNextInstanceEventArgs) Implements IPlayerController.StartupNextInstance

    ''' <summary>
    ''' Rejects a null argument and forwards it as the StartupNextInstance event, with this
    ''' controller as sender.
    ''' </summary>
    Public Sub OnStartupNextInstance(ByVal e As StartupNextInstanceEventArgs)
        If e Is Nothing Then
            Throw New ArgumentNullException("e", _
                                            "e is nothing.")
        End If

        RaiseEvent StartupNextInstance(Me, e)
    End Sub

    Public ReadOnly Property PlayList() As IPlayList Implements IPlayerController.PlayList
        Get
            Return _playList
        End Get
    End Property

    Private ReadOnly _playList As New PlayList()

    Private _config As DefaultControllerConfiguration

    Private _host As IMediaHost
    ''' <summary>
    ''' First block of the window that GetBufferProgress measures while the core is opening; it
    ''' moves when the receiver requests a block outside that window.
    ''' </summary>
    Private _lastBlockSoughtTo As Integer
    Private _playerCore As IPlayerCore
    Private WithEvents _preloader As MediaDataReceiverPreloader
    Private _receiver As IMediaDataReceiver
    Private _currentPlayingItem As IControllerPlayListItem

    Private WithEvents _adWrapper As ADWrapper
    Private WithEvents _trialModeTimer As TrialModeTimer
    ''' <summary>
    ''' Set by Stop and consumed by DoStop; Open and Dispose clear it so that a stop still waiting
    ''' on the thread pool does nothing.
    ''' </summary>
    Private _shouldStop As Boolean
    ''' <summary>
    ''' Serializes Open and DoStop so a stop cannot dispose transport components while an open is
    ''' building them.
    ''' </summary>
    Private ReadOnly _openLock As New Object
    ''' <summary>
    ''' Guards the hand-over of _preloader in DisposeTransportComponents.
    ''' </summary>
    Private ReadOnly _preloaderLock As New Object

    ''' <summary>
    ''' Every task that DownloadUrl creates; each is disposed together with the controller.
    ''' </summary>
    Private ReadOnly _downloadTasks As New List(Of DownloadTask)

    ''' <summary>
    ''' Must run before Play or GetBufferProgress touch the core: it creates the core from the
    ''' configured type name, wraps it in the ad wrapper and starts the service host.
    ''' </summary>
    Public Sub DelayedInitialization() Implements IPlayerController.DelayedInitialization
        _playerCore = CType(Activator.CreateInstance(Type.GetType(_config.PlayerCoreType)), IPlayerCore)
        _adWrapper = New ADWrapper(_playerCore)
        ServiceHost.Run()
    End Sub

    Public Function GetBufferProgress() As Double Implements Common.Interfaces.IPlayerController.GetBufferProgress
        ' While opening, progress is the average completion of the blocks the core needs next.
        ' Example: with EstimatedPreloadDataAmountOnSeek 400 and a block size of 262144 bytes, 400
        ' * 1024 / 262144 = 1.5625 rounds up to 2 blocks.
        Select Case _playerCore.State
            Case PlayerState.Opening
                Dim nextBlockToEnsure As Integer = _receiver.LastRequestedBlock
                Dim preloadBlocksNeeded As Integer = Math.Ceiling(_config.EstimatedPreloadDataAmountOnSeek * 1024 / _receiver.BlockSize)
                ' The window restarts at the requested block only when that block falls outside
                ' the current window. Example: with the window at 10 and 2 blocks needed, a
                ' request for 11 or 12 keeps it at 10, while 9 or 13 moves it to that block.
                If nextBlockToEnsure < _lastBlockSoughtTo OrElse _
                   nextBlockToEnsure > _lastBlockSoughtTo + preloadBlocksNeeded Then
                    _lastBlockSoughtTo = nextBlockToEnsure
                End If

                Dim totalCompletionPercentage As Double = 0

                ' The upper bound is capped at the file's last block index, ceiling(FileLength /
                ' BlockSize) - 1, so no block past the end is queried.
                For i = _lastBlockSoughtTo To Math.Min(_lastBlockSoughtTo + preloadBlocksNeeded - 1, CInt(Math.Ceiling(_receiver.FileLength / _receiver.BlockSize) - 1))
                    totalCompletionPercentage += _receiver.GetBlockCompletionPercentage(i)
                Next
                totalCompletionPercentage = totalCompletionPercentage / preloadBlocksNeeded
                Return totalCompletionPercentage
            ' During playback, progress is the preloader's completed share, scaled by the ad's
            ' progress until the ad is fully played. Example: 1 of 2 blocks with the ad half
            ' played gives 0.5 * 0.5 = 0.25. With no preloader, as after a skipped preload or a
            ' stop, it is 0.
            Case PlayerState.Playing, PlayerState.Paused
                If _preloader Is Nothing Then Return 0
                Dim progress = _preloader.CompletedBlockCount / _preloader.PreloadBlockCount
                If Not _adWrapper.IsFullyPlayed Then
                    progress *= _adWrapper.PlayProgress
                End If
                Return progress
            ' Any other state reports buffering as complete.
            Case Else
                Return 1
        End Select
    End Function

    Public Function GetDownloadSpeed() As Integer Implements IPlayerController.GetDownloadSpeed
        If _receiver Is Nothing Then Return 0

        Dim speed As Integer
        ' Another thread can clear _receiver through DisposeTransportComponents between the check
        ' above and this read, which surfaces as a NullReferenceException. A RemotingException
        ' comes from the remote receiver. Both cases report a speed of 0.
        Try
            speed = _receiver.DownloadSpeed
        Catch ex As NullReferenceException
            speed = 0
        Catch ex As RemotingException
            speed = 0
        End Try
        Return speed
    End Function

    Public Function GetPlayerCore() As IPlayerCore Implements IPlayerController.GetPlayerCore
        Return _playerCore
    End Function

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            Log.Info("Dispose called")
            RemoveHandler ConfigurationManager.ConfigurationUpdated, AddressOf OnConfigurationUpdated
            ' A Stop still queued finds its flag cleared and leaves the disposed core alone.
            SyncLock _openLock
                _shouldStop = False
            End SyncLock

            If _trialModeTimer IsNot Nothing Then
                _trialModeTimer.Dispose()
                _trialModeTimer = Nothing
            End If

            ' The core is disposed before the host and the receiver it was opened on.
            If _playerCore IsNot Nothing Then
                _playerCore.Dispose()
                _playerCore = Nothing
            End If

            DisposeTransportComponents()

            If _adWrapper IsNot Nothing Then
                _adWrapper.Dispose()
                _adWrapper = Nothing
            End If

            ' Each task disposes its own receiver; the list keeps its entries.
            For Each task As DownloadTask In _downloadTasks
                task.Dispose()
            Next
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Bound to both PreloadComplete and FullyPlayed, so whichever finishes last opens the core,
    ''' and the first of the two finds the other condition false and does nothing. The preload path
    ''' is taken only for items without a start position, so the core opens from the beginning.
    ''' </summary>
    Private Sub _preloader_PreloadComplete(ByVal sender As Object, ByVal e As EventArgs) Handles _preloader.PreloadComplete, _adWrapper.FullyPlayed
        If _adWrapper.IsFullyPlayed AndAlso _preloader.PreloadCompleted Then
            _playerCore.Open(_host, Common.VideoType.Single)
        End If
    End Sub

    Private Sub DisposeTransportComponents()
        LoggingUtils.Enter(Log, "DisposeTransportComponents")

        ' Interlocked.Exchange, or the preloader lock for the event-bound preloader, takes each
        ' component out exactly once, so calls from Dispose, Open and DoStop never dispose the
        ' same object twice.
        Dim preloader As MediaDataReceiverPreloader
        SyncLock _preloaderLock
            preloader = _preloader
            _preloader = Nothing
        End SyncLock
        If preloader IsNot Nothing Then
            Log.Debug("Disposing MediaDataReceiverPreloader")
            preloader.Dispose()
        End If

        ' After the preloader, the host that was handed the receiver is disposed before the
        ' receiver itself.
        Dim localHost As IMediaHost = Interlocked.Exchange(_host, Nothing)
        If localHost IsNot Nothing Then
            Log.Debug("Disposing IMediaHost")
            localHost.Dispose()
        End If

        Dim localReceiver As IMediaDataReceiver = Interlocked.Exchange(_receiver, Nothing)
        If localReceiver IsNot Nothing Then
            Log.Debug("Disposing IMediaDataReceiver")
            localReceiver.Dispose()
        End If

        LoggingUtils.Exit(Log, "DisposeTransportComponents")
    End Sub

    Private Sub OnConfigurationUpdated(ByVal sender As Object, ByVal e As EventArgs)
        ' Replaces the whole configuration object, so later reads of the preload amount and the
        ' type names see the new values. CreateFileAssociation writes its flag into whichever
        ' object is current.
        _config = ConfigurationManager.GetConfiguration(Of DefaultControllerConfiguration)()
    End Sub

    ''' <summary>
    ''' Thread pool entry point for Play: it logs a failed open and rethrows the exception on the
    ''' pool thread.
    ''' </summary>
    Private Sub Open_TP(ByVal state As Object)
        Try
            Open(state)
        Catch ex As Exception
            Log.Error("Error while opening torrent: ", ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Detaches itself first so each loader delivers its result only once. The sender must be both
    ''' the loader and an IEnumerable of the loaded items, and on failure the play list is left as
    ''' it was.
    ''' </summary>
    Private Sub OnPlayListLoadComplete(ByVal sender As Object, ByVal e As OperationResultEventArgs)
        Dim loader = CType(sender, IAsyncLoad)
        RemoveHandler loader.LoadComplete, AddressOf OnPlayListLoadComplete

        If e.Success Then
            SyncLock PlayList
                PlayList.BeginEdit()
                ' Whether the list was empty is taken before Clear and passed to EndEdit along
                ' with index 0.
                Dim isEmpty = PlayList.Count = 0
                PlayList.Clear()
                CType(sender, IEnumerable(Of IPlayListItem)).ForEach(AddressOf PlayList.Add)
                PlayList.EndEdit(isEmpty, 0)
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Unwraps LazyLoadException recursively to its inner exception, and a LazyLoadException
    ''' without one ends in the generic invalid URL message. An outdated version offers to open the
    ''' homepage; any other error is logged and reported as an invalid URL.
    ''' </summary>
    Public Sub HandleCreatePlayListItemException(ByVal ex As Exception, ByVal url As String)
        If TypeOf ex Is LazyLoadException Then
            HandleCreatePlayListItemException(ex.InnerException, url)
        ElseIf TypeOf ex Is VersionOutdatedException Then
            If MessageBox.Show(Utils.GetMainWindow, _
                               String.Format(My.Resources.VersionTooOldMessage, My.Resources.HomepageUrl), _
                               My.Application.Info.ProductName, _
                               MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation) = DialogResult.OK Then
                Utils.LaunchUrl(My.Resources.HomepageUrl)
            End If
        Else
            Log.WarnFormat("Error while parsing url ""{0}"": {1}", url, ex)
            MessageBox.Show(Utils.GetMainWindow, _
                            String.Format(My.Resources.InvalidUrlMessage, url), _
                            My.Application.Info.ProductName, _
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Builds the receiver through RemotePlayerComponentFactory from a MediaReceiverFactory that
    ''' carries the item's receiver type name and init data.
    ''' </summary>
    Private Shared Function CreateReceiver(ByVal item As IControllerPlayListItem) As IMediaDataReceiver
        Return RemotePlayerComponentFactory.CreateRemoteComponentByFactory(Of IMediaDataReceiver)(New MediaReceiverFactory(item.ReceiverType.AssemblyQualifiedName, _
                                                                                                            item.InitData))
    End Function

    Private Overloads Sub Open(ByVal item As IControllerPlayListItem)
        SyncLock _openLock
            ' Clearing the flag inside the lock cancels any Stop whose DoStop has not run yet, so
            ' a Play issued after Stop is not undone by it.
            _shouldStop = False

            ServiceHost.Run()

            Dim shouldSkipPreload = False

            If item.Url.ToLowerInvariant.StartsWith("i264-local://") OrElse _
                item.Url.ToLowerInvariant.StartsWith("i264-direct://") OrElse _
                item.StartPosition > 0 Then
                _adWrapper.IsFullyPlayed = True
                shouldSkipPreload = True
            End If

            Try
                ' The ad is started only when preloading and only when the core is not paused.
                If Not shouldSkipPreload AndAlso _playerCore.State <> PlayerState.Paused Then
                    _adWrapper.Play()
                End If

                _currentPlayingItem = item

                ' A trial timer is created only if none exists, so moving from one trial item to
                ' another keeps the existing limit; a non-trial item removes the timer.
                If item.IsTrialMode Then
                    If _trialModeTimer Is Nothing Then
                        _trialModeTimer = New TrialModeTimer(_playerCore, TimeSpan.FromMinutes(item.TrialModeParameters.MinutesLimit))
                        _trialModeTimer.Enabled = True
                    End If
                Else
                    If _trialModeTimer IsNot Nothing Then
                        _trialModeTimer.Dispose()
                        _trialModeTimer = Nothing
                    End If
                End If
            Catch ex As LazyLoadException
                HandleCreatePlayListItemException(ex, item.Url)
                Exit Sub
            End Try

            ' Previous components are released before new ones are assigned, so the fields never
            ' hold two sessions at once.
            DisposeTransportComponents()

            _receiver = CreateReceiver(item)

            ' A host factory supplied by the item takes precedence over the configured
            ' MediaHostType.
            If item.MediaHostFactory IsNot Nothing Then
                _host = RemotePlayerComponentFactory.CreateRemoteComponentByFactory(Of IMediaHost)(item.MediaHostFactory)
            Else
                _host = RemotePlayerComponentFactory.CreateComponent(Of IMediaHost)(Type.GetType(_config.MediaHostType))
            End If
            _host.SetReceiver(_receiver)

            ' Skipped items open at once at their start position. Otherwise the preloader waits
            ' for the same number of blocks that GetBufferProgress uses. Assigning it to the
            ' WithEvents field hooks PreloadComplete, which opens the core later.
            If shouldSkipPreload Then
                _playerCore.Open(_host, Common.VideoType.Single, item.StartPosition)
            Else
                _preloader = New MediaDataReceiverPreloader(_receiver, Math.Ceiling(_config.EstimatedPreloadDataAmountOnSeek * 1024 / _receiver.BlockSize), 2)
            End If
        End SyncLock
    End Sub

    Public Sub Play(ByVal item As IPlayListItem) Implements IPlayerController.Play
        ' Returns at once, and the open runs on a pool thread. The item must be an
        ' IControllerPlayListItem, or the cast throws here on the caller's thread.
        ThreadPool.QueueUserWorkItem(AddressOf Open_TP, CType(item, IControllerPlayListItem))
    End Sub

    Public Sub DisplayDebugUI() Implements IPlayerController.DisplayDebugUI
        ' The invoker is a remote component for BTEngineInfoRemoteHost and is disposed as soon as
        ' the call returns.
        Using invoker As IRemoteInvoker = RemotePlayerComponentFactory.CreateComponent(Of IRemoteInvoker, BTEngineInfoRemoteHost)()
            invoker.Invoke(Nothing)
        End Using
    End Sub

    Public ReadOnly Property IsDownloadCompleted As Boolean Implements IPlayerController.IsDownloadCompleted
        Get
            ' Copied to a local so a concurrent DisposeTransportComponents cannot clear it between
            ' the null check and the read; the download counts as complete only when
            ' PercentCompleted is exactly 1.
            Dim receiver = _receiver
            Return receiver IsNot Nothing AndAlso receiver.PercentCompleted = 1
        End Get
    End Property

    Public Event TrialModeTimeLimitExceeded As EventHandler Implements IPlayerController.TrialModeTimeLimitExceeded

    Private Sub _trialModeTimer_TimeLimitExceeded(ByVal sender As Object, ByVal e As EventArgs) Handles _trialModeTimer.TimeLimitExceeded
        ' Stops playback and resets the ad so the next preloaded open plays it again. It also
        ' drops the timer, so IsInTrialMode turns false before listeners are told.
        _playerCore.Stop()
        _adWrapper.IsFullyPlayed = False
        _trialModeTimer.Dispose()
        _trialModeTimer = Nothing
        RaiseEvent TrialModeTimeLimitExceeded(Me, EventArgs.Empty)
    End Sub

    Private Sub CreateFileAssociationImpl()
        ' Registers per user under HKEY_CURRENT_USER\Software\Classes: the extension maps to the
        ' I264Movie class, which gets a display name, an icon from the icons folder beside this
        ' assembly, and an open command.
        Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\" & My.Resources.FileAssociationExtension, String.Empty, "I264Movie")
        Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\I264Movie", String.Empty, My.Resources.FileAssociationName)

        Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\I264Movie\DefaultIcon", String.Empty, _
                                          Path.Combine( _
                                       Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), _
                                        "icons" & _
                                        Path.DirectorySeparatorChar & "i264mov.ico"))


        Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\I264Movie\Shell", String.Empty, _
                    "open")
        Dim startInfo As ProcessStartInfo = New ProcessStartInfo()
        Utils.FillManagedProcessStartInfo(System.Reflection.Assembly.GetEntryAssembly().Location, startInfo)
        Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\I264Movie\Shell\Open\Command", String.Empty, _
                    String.Format("""{0}"" {1} ""i264-local:///%1""", Path.GetFullPath(startInfo.FileName.Trim(""""c)), startInfo.Arguments))
    End Sub

    Private Sub CreateFileAssociation()
        ' Runs the registration until it succeeds once. A failure is logged and the flag stays
        ' False, so the next save or download tries again.
        If _config.LocalFileAssociationCreated Then Return

        Try
            CreateFileAssociationImpl()
            _config.LocalFileAssociationCreated = True
        Catch ex As Exception
            Log.Warn("Unable to create file association: ", ex)
        End Try
    End Sub

    Public Function SavePlayingItem(ByVal fileName As String) As ICancellableOperationProgress Implements IPlayerController.SavePlayingItem
        ' Requires a current item that reports itself savable; the saver works from the current
        ' receiver.
        If _currentPlayingItem Is Nothing OrElse Not _currentPlayingItem.IsSavable Then
            Throw New InvalidOperationException("Can't save the item.")
        End If

        CreateFileAssociation()

        Return New PlayListItemSaver(_currentPlayingItem, fileName, _receiver)
    End Function

    ''' <summary>
    ''' Creates a <see cref="IPlayListItem" /> given file URL.
    ''' </summary>
    Function CreatePlayListItem(ByVal url As String) As IPlayListItem Implements IPlayerController.CreatePlayListItem
        ' When the factory yields several items for one URL, only the first is returned, and First
        ' throws if it yields none.
        Return PlayListItemFactory.Create(url).First
    End Function

    Public ReadOnly Property IsInTrialMode() As Boolean Implements IPlayerController.IsInTrialMode
        Get
            ' Trial mode means the timer exists; Open creates it, and the time-limit handler or a
            ' non-trial Open removes it.
            Return _trialModeTimer IsNot Nothing
        End Get
    End Property

    Public Sub PlayUrl(ByVal url As String) Implements IPlayerController.PlayUrl
        PlayUrl(url, 0)
    End Sub

    Public Sub PlayUrl(ByVal url As String, ByVal startPosition As Double) Implements IPlayerController.PlayUrl
        If String.IsNullOrEmpty(url) Then Throw New ArgumentException("url is nothing or empty.", "url")
        ' This BeginEdit is balanced by the EndEdit in CreatePlayListFromUrlList. Only the first
        ' item gets the start position and is played, and an empty list returns without playing.
        PlayList.BeginEdit()
        PlayList.Clear()
        CreatePlayListFromUrlList(url)
        If PlayList.Count = 0 Then Return
        CType(PlayList(0), PlayListItemBase).StartPosition = startPosition
        Play(PlayList(0))
    End Sub

    ''' <summary>
    ''' Fills the play list, which PlayUrl has opened for editing, with the items made from url and
    ''' ends the edit. A url that makes no item leaves the list empty, and the error is shown
    ''' through HandleCreatePlayListItemException.
    ''' </summary>
    Private Sub CreatePlayListFromUrlList(ByVal url As String)
        Dim preferredItemIndex As Integer = 0
        Dim failure As Exception = Nothing
        ' Items added before a failure stay in the list, and preferredItemIndex stays at 0.
        Try
            PlayListItemFactory.Create(url).ForEach(AddressOf PlayList.Add)
            preferredItemIndex = PlayListItemFactory.GetPreferredItemIndex(url)
        Catch ex As Exception
            failure = ex
        Finally
            ' Placed in Finally so the edit is closed even when the factory throws; the error
            ' dialog is shown only afterwards.
            PlayList.EndEdit(False, preferredItemIndex)
        End Try

        If failure IsNot Nothing Then
            HandleCreatePlayListItemException(failure, url)
        End If
    End Sub

    Private Sub DoStop(ByVal state As Object)
        Log.Debug("DoStop")
        SyncLock _openLock
            ' Acts only if no Open or Dispose has cleared the flag since Stop set it, and clearing
            ' it lets the next Stop queue again.
            If _shouldStop Then
                _shouldStop = False
                _playerCore.Stop()
                ' Dispose preloader, host and receiver
                DisposeTransportComponents()
            End If
        End SyncLock
    End Sub

    Public Sub [Stop]() Implements IPlayerController.Stop
        Log.Debug("Stop")
        ' While a stop is pending, further calls return without queuing another.
        If _shouldStop Then Return

        _shouldStop = True

        ThreadPool.QueueUserWorkItem(AddressOf DoStop)
        Log.Debug("Queued DoStop")
    End Sub

    Public Function DownloadUrl(ByVal url As String) As IDownloadTask Implements IPlayerController.DownloadUrl
        If String.IsNullOrEmpty(url) Then Throw New ArgumentException("url is nothing or empty.", "url")

        ' Each call builds a new item, receiver and task, and the task stays in _downloadTasks
        ' until the controller is disposed.
        Dim item As IPlayListItem = PlayListItemFactory.Create(url).First
        Dim task As New DownloadTask(CreateReceiver(item), item)
        _downloadTasks.Add(task)
        CreateFileAssociation()

        Return task
    End Function

    Public ReadOnly Property LocalMovieExtension As String Implements IPlayerController.LocalMovieExtension
        Get
            ' This is the extension that CreateFileAssociationImpl registers and that
            ' DownloadTask.SaveAs writes as a serialized item.
            Return My.Resources.FileAssociationExtension
        End Get
    End Property

End Class

''' <summary>
''' Settings are stored in the base indexer under their JSON property names.
''' EstimatedPreloadDataAmountOnSeek, 400 by default and at least 0, is multiplied by 1024 and
''' divided by the receiver's block size to give the block count that Open preloads and
''' GetBufferProgress measures.
''' </summary>
Public Class DefaultControllerConfiguration
    Inherits PlayerComponentConfigurationBase

    Private Const propName_PreloadDataAmountOnSeek = "estimatedPreloadDataAmountOnSeek"
    Private Const propName_MediaHostType = "mediaHostType"
    Private Const propName_PlayerCoreType = "playerCoreType"
    Private Const propName_LocalFileAssociationCreated As String = "localFileAssociationCreated"

    <Newtonsoft.Json.JsonProperty(propName_LocalFileAssociationCreated)> _
    <System.ComponentModel.DefaultValue(False)> _
    Public Property LocalFileAssociationCreated As Boolean
        Get
            Return CType(Me(propName_LocalFileAssociationCreated), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me(propName_LocalFileAssociationCreated) = value
        End Set
    End Property

    <Newtonsoft.Json.JsonProperty(propName_PlayerCoreType)> _
    Public Property PlayerCoreType As String
        Get
            Return CType(Me(propName_PlayerCoreType), String)
        End Get
        Set(ByVal value As String)
            Me(propName_PlayerCoreType) = value
        End Set
    End Property

    <Newtonsoft.Json.JsonProperty(propName_MediaHostType)> _
    Public Property MediaHostType As String
        Get
            Return CType(Me(propName_MediaHostType), String)
        End Get
        Set(ByVal value As String)
            Me(propName_MediaHostType) = value
        End Set
    End Property

    <Newtonsoft.Json.JsonProperty(propName_PreloadDataAmountOnSeek)> _
    <System.ComponentModel.DefaultValue(400)> _
    <System.Configuration.IntegerValidator(MinValue:=0, MaxValue:=Integer.MaxValue)> _
    Public Property EstimatedPreloadDataAmountOnSeek As Integer
        Get
            Return CInt(Me(propName_PreloadDataAmountOnSeek))
        End Get
        Set(ByVal value As Integer)
            Me(propName_PreloadDataAmountOnSeek) = value
        End Set
    End Property

End Class
