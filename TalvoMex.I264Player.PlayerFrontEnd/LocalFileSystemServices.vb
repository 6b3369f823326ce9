Imports System.IO
Imports System.Windows.Forms
Imports TalvoMex.I264Player.Silverlight.Hosting
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host
Imports TalvoMex.I264Player.Common

Public Class LocalFileSystemServices
    Inherits DispatchObjectImplementerBase
    Implements ILocalFileSystemServices

#Region "Private Fields"

    ''' <summary>
    ''' Dialogs are created lazily on first use and then kept, so later calls reopen with the
    ''' previous folder and file name.
    ''' </summary>
    Private _openFileDialog As OpenFileDialog
    Private _saveFileDialog As SaveFileDialog
    Private _folderDialog As FolderBrowserDialog
    ''' <summary>
    ''' Owner window passed to the CommonDialogs helpers on the Mono-on-Windows path; the WinForms
    ''' dialogs are shown without it.
    ''' </summary>
    Private _mainWindow As IWin32Window

#End Region

#Region "Public Constructors"

    Public Sub New(ByVal mainWindow As IWin32Window)
        If mainWindow Is Nothing Then
            Throw New ArgumentNullException("mainWindow", "mainWindow is nothing.")
        End If
        Me._mainWindow = mainWindow
    End Sub

#End Region

#Region "Public Methods"
    Private Sub TrySetAutoUpgradeEnabledImpl(ByVal dialog As FileDialog)
        dialog.AutoUpgradeEnabled = True
    End Sub

    ''' <summary>
    ''' The property set sits in its own method so that, on a framework lacking AutoUpgradeEnabled,
    ''' the MissingMethodException is raised at this call and swallowed, leaving the dialog's
    ''' default look.
    ''' </summary>
    Private Sub TrySetAutoUpgradeEnabled(ByVal dialog As FileDialog)
        Try
            TrySetAutoUpgradeEnabledImpl(dialog)
        Catch ex As MissingMethodException
        End Try
    End Sub

    Public Function BrowseForFile(ByVal filter As String) As String Implements ILocalFileSystemServices.BrowseForFile
        If Me._openFileDialog Is Nothing Then
            Me._openFileDialog = New OpenFileDialog() With {.AddExtension = True, .CheckFileExists = True, .CheckPathExists = True, .Multiselect = False, .ShowReadOnly = False, .ValidateNames = True}
            TrySetAutoUpgradeEnabled(Me._openFileDialog)
        End If
        Me._openFileDialog.Filter = filter

        ' Under Mono on Windows the CommonDialogs helper is shown instead of the WinForms dialog,
        ' seeded with the last chosen file name.
        If Utils.IsRunningOnMono AndAlso Utils.IsRunningOnWindows Then
            Dim result = CommonDialogs.ShowOpen(filter, _openFileDialog.FileName, _mainWindow)
            ' Only a real selection is remembered; a cancelled or empty result leaves the previous
            ' name in place and is returned unchanged.
            If Not String.IsNullOrEmpty(result) Then
                _openFileDialog.FileName = result
            End If

            Return result
        Else
            ' Cancel yields Nothing rather than an empty string.
            Return If(Me._openFileDialog.ShowDialog() = Windows.Forms.DialogResult.OK, Me._openFileDialog.FileName, Nothing)
        End If


    End Function

    Public Function BrowseForDirectory() As String Implements ILocalFileSystemServices.BrowseForDirectory

        ' This path creates no FolderBrowserDialog, so no earlier selection is reused here; the
        ' helper starts at My Computer.
        If Utils.IsRunningOnMono AndAlso Utils.IsRunningOnWindows Then
            Return CommonDialogs.BrowseForFolder("", True, Environment.SpecialFolder.MyComputer, _mainWindow)
        End If

        If Me._folderDialog Is Nothing Then
            Me._folderDialog = New FolderBrowserDialog
        End If
        Return If(Me._folderDialog.ShowDialog() = Windows.Forms.DialogResult.OK, Me._folderDialog.SelectedPath, Nothing)
    End Function

    Public Function BrowseForSaveFile(ByVal filter As String, ByVal defaultFileName As String) As String Implements ILocalFileSystemServices.BrowseForSaveFile
        If Me._saveFileDialog Is Nothing Then
            Me._saveFileDialog = New SaveFileDialog() With {.AddExtension = True, .OverwritePrompt = True, .ValidateNames = True}
            TrySetAutoUpgradeEnabled(Me._saveFileDialog)
        End If
        Me._saveFileDialog.Filter = filter
        ' A rooted default is split, e.g. "C:\Videos\clip.mp4" opens in "C:\Videos" with
        ' "clip.mp4" prefilled; a relative name is used as the file name unchanged.
        If System.IO.Path.IsPathRooted(defaultFileName) Then
            _saveFileDialog.InitialDirectory = Path.GetDirectoryName(defaultFileName)
            defaultFileName = Path.GetFileName(defaultFileName)
        End If
        Me._saveFileDialog.FileName = defaultFileName
        If Utils.IsRunningOnMono AndAlso Utils.IsRunningOnWindows Then
            Dim result = CommonDialogs.ShowSave(filter, _saveFileDialog.FileName, _mainWindow)

            If Not String.IsNullOrEmpty(result) Then
                _saveFileDialog.FileName = result
            End If
            Return result
        Else
            Return If(Me._saveFileDialog.ShowDialog() = Windows.Forms.DialogResult.OK, Me._saveFileDialog.FileName, Nothing)
        End If
    End Function

    Public Sub OpenFileContainingFolder(ByVal fileName As String) Implements ILocalFileSystemServices.OpenFileContainingFolder
        ' Relative names are resolved against the current directory before choosing which command
        ' to run.
        fileName = Path.GetFullPath(fileName)
        If Not Utils.IsRunningOnWindows Then
            ' Explorer is a Windows program; elsewhere the desktop's opener opens the folder.
            Process.Start("xdg-open", """" & Path.GetDirectoryName(fileName) & """")
        ElseIf File.Exists(fileName) Then
            ' An existing file is opened in Explorer with /select, so its folder opens with the
            ' file highlighted.
            Process.Start("explorer", String.Format("/select,""{0}""", fileName))
        Else
            ' For a file that does not exist, only its parent directory is opened.
            Process.Start("explorer", String.Format("""{0}""", Path.GetDirectoryName(fileName)))
        End If
    End Sub

    Public Function FileExists(ByVal fileName As String) As Boolean Implements ILocalFileSystemServices.FileExists
        Return File.Exists(fileName)
    End Function

#End Region

#Region "Public Properties"

    Public ReadOnly Property MainWindow() As IWin32Window Implements ILocalFileSystemServices.MainWindow
        Get
            Return Me._mainWindow
        End Get
    End Property

#End Region

End Class
