Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports TalvoMex.I264Player.Common.Diagnostics
Imports TalvoMex.I264Player.Common.Utils

Namespace Configuration
''' <summary>
''' Static-only holder that finds the profile directory, loads configuration through a provider,
''' watches the file for outside edits and saves when the process exits.
''' </summary>
Public Class ConfigurationManager
    ''' <summary>
    ''' MergeProfiles skips any source folder that contains a file with this name, together with all
    ''' of its subfolders.
    ''' </summary>
    Public Const DO_NOT_MERGE_FILE_NAME As String = ".do-not-merge"

    ''' <summary>
    ''' The constructor is private so the type is never instantiated; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    Private Shared ReadOnly CONFIGURATION_FILE_NAME As String
    Private Shared ReadOnly CONFIGURATION_DIRECTORY_SUFFIX As String

    ''' <summary>
    ''' The order matters. The defaults must load before CommonConfiguration can supply the file
    ''' name and folder suffix, and RetrieveProfileDirectory needs both when ProfileDirectory is
    ''' first read. Profiles are merged into that directory before the saved file is read from it.
    ''' In design mode everything is skipped, so the names stay Nothing.
    ''' </summary>
    Shared Sub New()
        If IsDesignMode Then
            Return
        End If

        ' A plain log4net logger is needed here because MergeProfiles and ReloadConfiguration log
        ' before logging is configured from the loaded settings.
        Log = log4net.LogManager.GetLogger(GetType(ConfigurationManager).Name)

        _provider.LoadDefaultConfigurations()
        Dim commonConfig As CommonConfiguration = GetConfiguration(Of CommonConfiguration)()
        CONFIGURATION_FILE_NAME = commonConfig.ConfigurationFileName
        CONFIGURATION_DIRECTORY_SUFFIX = commonConfig.ProfileDirectorySuffix
        MergeProfiles()
        ReloadConfiguration()
        InitFileSystemWatcher()

        ' re-configure logging here, in case they are changed in the configuration file
        LoggingUtils.ResetConfiguration()
        LoggingUtils.ConfigureLog4net()
        Log = LoggingUtils.GetLog(GetType(ConfigurationManager))

        AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf OnProcessExit
    End Sub

    ''' <summary>
    ''' This has no body: calling it only forces the shared constructor to run, so loading and
    ''' merging happen at a point the caller chooses.
    ''' </summary>
    Public Shared Sub EnsureInitialized()
    End Sub

    ''' <summary>
    ''' Shared field initializers run before the shared constructor's body, so the provider already
    ''' exists when Sub New calls it.
    ''' </summary>
    Private Shared _provider As IConfigurationProvider = New JsonConfigurationProvider()
    Private Shared ReadOnly _syncRoot As New Object()

    ''' <summary>
    ''' Declared WithEvents so _fsWatcher_Changed is attached to whatever watcher is assigned here.
    ''' </summary>
    Private Shared WithEvents _fsWatcher As FileSystemWatcher
    ''' <summary>
    ''' Guards the change handler so only one thread debounces and reloads at a time.
    ''' </summary>
    Private Shared _fsWatcherSyncRoot As New Object()
    ''' <summary>
    ''' Set once the process is exiting; each place that re-enables the watcher reads it, so the
    ''' watcher stays off from then on.
    ''' </summary>
    Private Shared _exiting As Boolean

    Public Shared Event ConfigurationUpdated As EventHandler

    ''' <summary>
    ''' Depends on ProfileDirectory, so the first read may trigger the directory search.
    ''' </summary>
    Private Shared ReadOnly Property ConfigFileName() As String
        Get
            Return Path.Combine(ProfileDirectory, CONFIGURATION_FILE_NAME)
        End Get
    End Property

    Private Shared _profileDirectory As String
    ''' <summary>
    ''' Resolved lazily with double-checked locking; the search also fills _profileLocations, which
    ''' MergeProfiles reads.
    ''' </summary>
    Public Shared Property ProfileDirectory() As String
        Get
            If String.IsNullOrEmpty(_profileDirectory) Then
                SyncLock _syncRoot
                    If String.IsNullOrEmpty(_profileDirectory) Then
                        _profileDirectory = RetrieveProfileDirectory()
                    End If
                End SyncLock
            End If
            Return _profileDirectory
        End Get
        Friend Set(ByVal value As String)
            SyncLock _syncRoot
                _profileDirectory = value
            End SyncLock
        End Set
    End Property

    Private Shared Sub InitFileSystemWatcher()
        _fsWatcher = New FileSystemWatcher(Path.GetDirectoryName(ConfigFileName), Path.GetFileName(ConfigFileName))
        ' Only size and last-write changes are watched; Created events still reach the handler
        ' through its Handles clause.
        _fsWatcher.NotifyFilter = NotifyFilters.Size Or NotifyFilters.LastWrite
        _fsWatcher.EnableRaisingEvents = True
    End Sub

    Private Shared ReadOnly Log As log4net.ILog

    ''' <summary>
    ''' Returns Nothing in design mode, where the shared constructor did no loading.
    ''' </summary>
    Public Shared Function GetConfiguration(Of TConfigClass As {PlayerComponentConfigurationBase, New})() As TConfigClass
        If IsDesignMode Then
            Return Nothing
        End If

        Return CType(GetConfiguration(GetType(TConfigClass)), TConfigClass)
    End Function

    Private Shared _profileLocations As String()
    ''' <summary>
    ''' Moves files from every other existing profile location into the profile directory. A stack
    ''' of source/destination pairs lets subfolders be walked depth-first without recursion.
    ''' </summary>
    Public Shared Sub MergeProfiles()
        Dim pending As New Stack(Of KeyValuePair(Of String, String))
        Dim dest As String = ProfileDirectory
        For Each dir As String In _profileLocations
            ' The active directory is excluded so its files are not merged onto themselves.
            If Directory.Exists(dir) AndAlso Not dir.Equals(dest) Then
                pending.Push(New KeyValuePair(Of String, String)(dir, dest))
            End If
        Next

        Do While pending.Count > 0
            Dim cItem As KeyValuePair(Of String, String) = pending.Pop()

            If File.Exists(Path.Combine(cItem.Key, DO_NOT_MERGE_FILE_NAME)) Then
                Continue Do
            End If

            Log.InfoFormat("Merging {0} to {1}", cItem.Key, cItem.Value)

            Try
                ' Subfolders are queued with a matching destination path. A file is copied when
                ' the destination is missing or not newer, and the source is then deleted even if
                ' no copy was made.
                For Each info As FileSystemInfo In New DirectoryInfo(cItem.Key).GetFileSystemInfos()
                    Try
                        If CBool(info.Attributes And FileAttributes.Directory) Then
                            pending.Push(New KeyValuePair(Of String, String)(info.FullName, Path.Combine(cItem.Value, info.Name)))
                            Continue For
                        End If

                        Dim sourceFile As FileInfo = DirectCast(info, FileInfo)
                        ' 104857600 bytes is 100 × 1024 × 1024, so files over 100 MiB stay where
                        ' they are and are neither copied nor deleted.
                        If sourceFile.Length > 104857600L Then
                            Continue For ' don't merge too large ones
                        End If

                        Dim destFile As New FileInfo(Path.Combine(cItem.Value, sourceFile.Name))
                        ' A source written later than the destination overwrites it; a destination
                        ' written later is kept, and the older source is still deleted below.
                        If Not destFile.Exists OrElse destFile.LastWriteTimeUtc <= sourceFile.LastWriteTimeUtc Then
                            If Not destFile.Directory.Exists Then
                                destFile.Directory.Create()
                            End If
                            sourceFile.CopyTo(destFile.FullName, True)
                        End If
                        ' A failed delete is ignored, so the file is considered again on the next
                        ' merge.
                        Try
                            sourceFile.Delete()
                        Catch ex As Exception
                        End Try
                    Catch ex As Exception
                        Log.WarnFormat("Unable to merge {0} to the profile. {1}", info.FullName, ex)
                    End Try
                Next
            Catch ex As Exception
                Log.WarnFormat("Unable to merge {0} to the profile. {1}", cItem.Key, ex)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' With the file gone, the reload yields only the defaults. The save then writes them back, so
    ''' the file exists again before listeners are told.
    ''' </summary>
    Public Shared Sub ResetToDefault()
        If File.Exists(ConfigFileName) Then
            File.Delete(ConfigFileName)
        End If

        ReloadConfiguration()
        PerformSave()

        OnConfigurationUpdated()
    End Sub

    ''' <summary>
    ''' Builds one editor for each cached configuration whose class carries
    ''' ConfigurationUIAttribute, shows the dialog, then commits or rolls back every editor
    ''' according to the result.
    ''' </summary>
    Public Shared Sub ShowConfigurationDialog(ByVal owner As IWin32Window)
        LoggingUtils.Enter(Log, "ShowConfigurationDialog")

        Dim saveChanges As DialogResult
        Using confDlg As New ConfigurationDialog()
            Log.Debug("Created ConfigurationDialog")
            For Each config As PlayerComponentConfigurationBase In _provider
                Log.Debug(config.ToString())
                If TypeOf config Is PlayerComponentConfigurationBase Then
                    Dim uiAttrib() As Object = config.GetType().GetCustomAttributes(GetType(ConfigurationUIAttribute), False)
                    If uiAttrib.Length <> 0 Then
                        ' The attribute's Type must derive from ConfigurationUIBase and have a
                        ' public parameterless constructor, or CreateInstance or the cast throws.
                        Dim fType As Type = CType(uiAttrib(0), ConfigurationUIAttribute).Type
                        Dim tmpUI As ConfigurationUIBase = CType(Activator.CreateInstance(fType), ConfigurationUIBase)
                        Log.Debug("Created ConfigurationUIBase")
                        ' SetConfigurationObject snapshots the object's state so a cancel can
                        ' restore it.
                        tmpUI.SetConfigurationObject(config)
                        confDlg.ConfigList.Add(tmpUI)
                        Log.Debug("Added to ConfigList")
                    End If
                End If
            Next config

            saveChanges = confDlg.ShowDialog(owner)

            ' Clean up
            For Each tmpUI As ConfigurationUIBase In confDlg.ConfigList
                ' Edits go straight into the cached objects, so OK keeps them and any other result
                ' restores the snapshots; only OK writes them to disk.
                If (saveChanges = DialogResult.OK) Then
                    tmpUI.SaveChanges()
                Else
                    tmpUI.RollbackChanges()
                End If
                tmpUI.Dispose()
            Next tmpUI

            If (saveChanges = DialogResult.OK) Then
                Save()
            End If
        End Using

        LoggingUtils.Exit(Log, "ShowConfigurationDialog")
    End Sub

    Public Shared Function GetConfiguration(ByVal type As Type) As PlayerComponentConfigurationBase
        Return _provider.GetConfigurationObject(type)
    End Function

    ''' <summary>
    ''' Sender is Nothing because the event is Shared.
    ''' </summary>
    Private Shared Sub OnConfigurationUpdated()
        RaiseEvent ConfigurationUpdated(Nothing, EventArgs.Empty)
    End Sub

    Private Shared Sub OnProcessExit(ByVal sender As Object, ByVal e As EventArgs)
        ' The watcher stays off: one turned back on keeps a thread reading that can hold the exit.
        _exiting = True
        PerformSave()
    End Sub

    ''' <summary>
    ''' Locks the provider, the same lock PerformSave takes, so a reload never runs while the file
    ''' is being written.
    ''' </summary>
    Private Shared Sub ReloadConfiguration()
        LoggingUtils.Enter(Log, "ReloadConfiguration")

        SyncLock _provider
            _provider.ReloadFromStorage(ConfigFileName)
        End SyncLock

        LoggingUtils.Exit(Log, "ReloadConfiguration")
    End Sub

    ''' <summary>
    ''' A failure is written to the console because this runs from the shared constructor's setup
    ''' path, where logging is not yet configured.
    ''' </summary>
    Private Shared Sub TryAddSpecialFolderAsProfileLocation(ByVal list As IList(Of String), ByVal folder As Environment.SpecialFolder)
        Try
            list.Add(Path.Combine(Environment.GetFolderPath(folder), CONFIGURATION_DIRECTORY_SUFFIX))
        Catch ex As Exception
            Console.WriteLine("Unable to get path for {0}: {1}", folder.ToString(), ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Candidates in order: the config folder next to the application, then the common, local and
    ''' roaming application-data folders with the suffix appended. The first one holding a
    ''' configuration file that opens for read/write wins; otherwise the first writable location;
    ''' otherwise the temp folder.
    ''' </summary>
    Private Shared Function RetrieveProfileDirectory() As String
        Dim locations As New List(Of String)

        locations.Add(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "config"))

        TryAddSpecialFolderAsProfileLocation(locations, Environment.SpecialFolder.CommonApplicationData)
        TryAddSpecialFolderAsProfileLocation(locations, Environment.SpecialFolder.LocalApplicationData)
        TryAddSpecialFolderAsProfileLocation(locations, Environment.SpecialFolder.ApplicationData)

        _profileLocations = locations.ToArray()

        Dim runnableDir As String
        For Each location As String In _profileLocations
            Dim configFilePath As String = Path.Combine(location, CONFIGURATION_FILE_NAME)
            If File.Exists(configFilePath) Then
                Try
                    ' Opening and at once closing the file only proves read/write access; a locked
                    ' or read-only file makes this location be skipped.
                    Using sr As FileStream = File.Open(configFilePath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                    End Using
                    runnableDir = location
                Catch ex As Exception
                    Continue For
                End Try
                Return runnableDir
            End If
        Next
        For Each location As String In _profileLocations
            If IsDirectoryWritable(location) Then
                Return location
            End If
        Next
        Return Path.GetTempPath()
    End Function

    ''' <summary>
    ''' Public entry that reloads and then notifies listeners; ReloadConfiguration alone raises
    ''' nothing.
    ''' </summary>
    Public Shared Sub Reload()
        ReloadConfiguration()
        OnConfigurationUpdated()
    End Sub

    Public Shared Sub Save()
        PerformSave()
    End Sub

    ''' <summary>
    ''' The watcher is off while writing so the application's own save does not trigger a reload;
    ''' afterwards it is turned back on unless the process is exiting.
    ''' </summary>
    Private Shared Sub PerformSave()
        Log.Debug("PerformSave")

        SyncLock _provider
            _fsWatcher.EnableRaisingEvents = False

            Try
                _provider.Save(ConfigFileName)
            Catch ex As Exception
                Log.Warn("Unable to save configuration: ", ex)
            Finally
                _fsWatcher.EnableRaisingEvents = Not _exiting
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Debounces outside edits. Re-entry is refused with TryEnter, then WaitForChanged blocks until
    ''' one full second passes with no change. Example: three writes 300 ms apart keep the loop
    ''' going, and one reload follows about a second after the last write.
    ''' </summary>
    Private Shared Sub _fsWatcher_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles _fsWatcher.Created, _fsWatcher.Changed
        If Monitor.TryEnter(_fsWatcherSyncRoot) Then
            Try
                Log.Info("Detected configuration change")
                _fsWatcher.EnableRaisingEvents = False
                Do While Not _fsWatcher.WaitForChanged(WatcherChangeTypes.Created Or WatcherChangeTypes.Deleted Or WatcherChangeTypes.Changed Or WatcherChangeTypes.Renamed, 1000).TimedOut
                    Log.Info("Detected another configuration change")
                Loop
                Reload()
            Finally
                _fsWatcher.EnableRaisingEvents = Not _exiting
                Monitor.Exit(_fsWatcherSyncRoot)
            End Try
        End If
    End Sub
End Class
End Namespace
