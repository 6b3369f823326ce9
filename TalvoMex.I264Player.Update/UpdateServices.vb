Imports TalvoMex.I264Server
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Diagnostics
Imports TalvoMex.I264Player.Common.Configuration
Imports TalvoMex.I264Player.Services
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Diagnostics
Imports System.Windows.Forms
Imports System.Text
Imports TalvoMex.I264Player.Common.Interfaces
Imports TalvoMex.I264Player.Remoting

Imports System.Security.Cryptography.RSA
Imports System.Security.Cryptography
Imports System.Security.Cryptography.RSACryptoServiceProvider
Imports System.Security.Cryptography.CryptoConfig

Imports ICSharpCode.SharpZipLib.Zip

Public NotInheritable Class UpdateServices

    Private Sub New()
    End Sub

    Private Const SIGNATURE_EXTENSION As String = ".sig"
    Private Const HASH_NAME As String = "SHA1"
    Private Const UPDATE_INSTALLER As String = "InstallUpdate.exe"
    Private Const ALTERNATIVE_UPDATE_INSTALLER As String = "InstallUpdate2.exe"


#Region "UAC Check"
    Private Declare Function IsUserAnAdmin Lib "shell32.dll" Alias "IsUserAnAdmin" () As Boolean
    ''' <summary>
    ''' Same check imported by ordinal instead of by name; it is used only for OS versions with
    ''' major below 6 and minor 0.
    ''' </summary>
    Private Declare Function IsUserAnAdminWin2000 Lib "shell32.dll" Alias "#680" () As Boolean
#End Region ' UAC Check

    Private Shared _currentVersion As Version

    Friend Shared ReadOnly UpdateFolderPath As String = Path.Combine(ConfigurationManager.ProfileDirectory, "update")
    Private Shared ReadOnly Log As log4net.ILog = LoggingUtils.GetStaticLog(GetType(UpdateServices))

    Public Shared ReadOnly Property CurrentVersion As Version
        Get
            ' Loaded once and cached; later reads return the stored value.
            If _currentVersion Is Nothing Then
                Try
                    Dim versionDocument As New Xml.XmlDocument()
                    versionDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "version.xml"))
                    _currentVersion = New Version(versionDocument.SelectSingleNode("/version/@value").Value)
                Catch ex As Exception
                    Log.WarnFormat("Unable to get current version. The program may be corrupted. {0}", ex)
                    _currentVersion = New Version(Assembly.GetEntryAssembly.GetName().Version.Major, 0, 0, 0)
                End Try
            End If

            Return _currentVersion
        End Get
    End Property

    Private Shared Function VerifySignature(fileName As String) As Boolean
        Dim signatureFileName As String = fileName + UpdateServices.SIGNATURE_EXTENSION
        If Not File.Exists(signatureFileName) Then
            Log.WarnFormat("Unable to find signature file for {0}", fileName)
            Return False
        End If

        Try
            Dim key As RSACryptoServiceProvider = New RSACryptoServiceProvider()
            key.FromXmlString(My.Resources.PublicKeyXml)

            Dim hash As HashAlgorithm = HashAlgorithm.Create(UpdateServices.HASH_NAME)
            Using fs As FileStream = File.OpenRead(fileName)
                Dim fileHash As Byte() = hash.ComputeHash(fs)

                Return key.VerifyHash(fileHash, MapNameToOID(UpdateServices.HASH_NAME), File.ReadAllBytes(signatureFileName))
            End Using
        Catch ex As Exception
            Log.ErrorFormat("Exception when verifying signature for {0}: {1}", fileName, ex)
            Return False
        End Try
    End Function

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining Or Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Public Shared Sub InstallAvailableUpdates()
        If Not Directory.Exists(UpdateServices.UpdateFolderPath) Then
            Return
        End If

        ' The install target is two directory levels above the running executable's folder.
        Dim targetDir As String = Path.Combine(Path.GetDirectoryName(Assembly.GetEntryAssembly.Location), String.Format("..{0}..", Path.DirectorySeparatorChar))
        targetDir = Path.GetFullPath(targetDir)

        Dim proc As Process = Nothing
        Dim afterUpdateRunCommand As String = String.Empty

        Dim fz As New FastZip()

        Dim files() As String = Directory.GetFiles(UpdateServices.UpdateFolderPath)
        ' Sorting fixes the order in which packages are applied and appended to the installer
        ' command line.
        Array.Sort(files)

        For Each updateFile As String In files
            ' Signature files are only consumed by VerifySignature, never processed as packages.
            If updateFile.ToLowerInvariant.EndsWith(UpdateServices.SIGNATURE_EXTENSION) Then
                Continue For
            End If

            If Not VerifySignature(updateFile) Then
                Log.WarnFormat("Signature verification for {0} failed, the file won't be processed.", updateFile)
                Continue For
            End If

            Dim extension As String = Path.GetExtension(updateFile).ToLowerInvariant
            Select Case extension
                Case ".exe"
                    ' An executable installer is used only if no installer process exists yet;
                    ' otherwise it and later files wait for a later run.
                    If proc IsNot Nothing Then Exit For
                    File.Delete(updateFile + UpdateServices.SIGNATURE_EXTENSION)

                    proc = New Process()
                    With proc.StartInfo
                        Utils.FillManagedProcessStartInfo(Assembly.GetEntryAssembly.Location, proc.StartInfo)

                        ' The installer is given the current app's launch command through
                        ' environment variables so it can restart the program afterwards.
                        Environment.SetEnvironmentVariable("POSTINSTALLEXECUTE", .FileName)
                        Environment.SetEnvironmentVariable("POSTINSTALLEXECUTEPARAM", String.Format("{0} {1}", .Arguments, GetCommandLineParameter))

                        .FileName = updateFile
                        .Arguments = String.Format("/VERYSILENT /DIR=""{0}"" /SUPPRESSMSGBOXES", targetDir)
                    End With
                    ' After an executable installer, no further files are processed in this run.
                    Exit For

                ' Zip packages share one updater process; each package adds a "-pack" argument to
                ' it.
                Case ".zip", ".zipimmed"
                    Dim updaterFileName As String = UpdateServices.UPDATE_INSTALLER

                    ' A ".zipimmed" package is first installed in place from a temporary
                    ' extraction; on success it is deleted and needs no restart.
                    If extension.Equals(".zipimmed") Then
                        Dim destination As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
                        Directory.CreateDirectory(destination)

                        Try
                            fz.ExtractZip(updateFile, destination, FastZip.Overwrite.Always, Nothing, Nothing, Nothing, False)

                            If InstallUpdateUtils.LockedAwareInstallDirectory(destination, targetDir) AndAlso InstallUpdateUtils.ProcessDelta(targetDir) Then
                                File.Delete(updateFile)
                                Continue For
                            End If

                            Log.WarnFormat("Unable to install package {0} without restart, falling back to installer method.", updateFile)
                        Catch ex As Exception
                            Log.WarnFormat("Unable to install package {0} without restart, falling back to installer method. Details: {1}", updateFile, ex)
                        Finally
                            Try
                                If Directory.Exists(destination) Then
                                    Directory.Delete(destination, True)
                                End If
                            Catch ex As Exception
                            End Try
                        End Try

                        ' Failed in-place installs switch to the alternative installer, renaming
                        ' it on a process already created by an earlier zip.
                        updaterFileName = UpdateServices.ALTERNATIVE_UPDATE_INSTALLER
                        If proc IsNot Nothing Then proc.StartInfo.FileName = proc.StartInfo.FileName.Replace(UpdateServices.UPDATE_INSTALLER, UpdateServices.ALTERNATIVE_UPDATE_INSTALLER)
                    End If

                    If proc Is Nothing Then
                        ' "-waitforexit" lets the updater wait for this program to close before it
                        ' replaces files.
                        proc = Utils.CreateManagedProcess(Path.Combine(Path.GetDirectoryName(Assembly.GetEntryAssembly.Location), updaterFileName), String.Format("-target ""{0}"" -waitforexit i264", targetDir))

                        Dim afterUpdateProc As New ProcessStartInfo()
                        Utils.FillManagedProcessStartInfo(Assembly.GetEntryAssembly.Location, afterUpdateProc)

                        afterUpdateRunCommand = String.Format(" -postinstall ""{0}"" {1} {2}", afterUpdateProc.FileName.Trim(""""c), afterUpdateProc.Arguments, GetCommandLineParameter())
                    End If

                    With proc.StartInfo
                        .Arguments += String.Format(" -pack ""{0}""", updateFile)
                    End With
            End Select
        Next

        ' A pending installer means the application must close: the user is told, services are
        ' stopped, and the process exits whether or not the start succeeded.
        If proc IsNot Nothing Then
            MessageBox.Show(Utils.GetMainWindow(), My.Resources.String_UpdateNeededRestartMessage, My.Application.Info.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)

            ServiceHost.SignalStop()
            ' The restart command is appended once, after all "-pack" arguments.
            proc.StartInfo.Arguments += afterUpdateRunCommand

            Dim isAdmin As Boolean = False
            Dim osVersion As Version = Environment.OSVersion.Version
            ' Admin rights are queried only when the OS major version is below 6; on any newer OS
            ' isAdmin stays False, so elevation is always requested.
            If osVersion.Major < 6 Then
                If osVersion.Minor < 1 Then
                    isAdmin = IsUserAnAdminWin2000()
                Else
                    isAdmin = IsUserAnAdmin()
                End If
            End If

            If Not isAdmin Then
                ' The "runas" verb works only through shell execution, which prompts for
                ' elevation.
                proc.StartInfo.UseShellExecute = True
                proc.StartInfo.Verb = "runas"
            End If

            Try
                proc.Start()
            Catch ex As Exception
                Log.Error("Unable to start updater process.", ex)

                MessageBox.Show(Utils.GetMainWindow(), My.Resources.String_UnableToInstallUpdateMessage, My.Application.Info.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

            Environment.Exit(0)
        End If

        ' Reached only when no installer was started, so the folder is kept for the installer when
        ' a restart is pending.
        Directory.Delete(UpdateServices.UpdateFolderPath, True)
    End Sub

    Public Shared Sub AsyncDownloadUpdate(service As ClientInterfaces.IClientServices)
        ThreadPool.QueueUserWorkItem(AddressOf DownloadUpdate, service)
    End Sub

    ''' <summary>
    ''' Rebuilds the current arguments without the executable path and quotes any argument that
    ''' contains a space; for example, app.exe -x "my file" gives: -x "my file".
    ''' </summary>
    Private Shared Function GetCommandLineParameter() As String
        Dim result As New StringBuilder()
        Dim commandLineArgs() As String = Environment.GetCommandLineArgs()
        For i As Integer = 1 To commandLineArgs.Length - 1
            If result.Length > 0 Then
                result.Append(" ")
            End If

            If commandLineArgs(i).Contains(" ") Then
                result.AppendFormat("""{0}""", commandLineArgs(i))
            Else
                result.Append(commandLineArgs(i))
            End If
        Next

        Return result.ToString()
    End Function

    Private Shared Sub DownloadUpdate(state As Object)
        Log.Info("Starting to download update...")

        Dim service As ClientInterfaces.IClientServices = TryCast(state, ClientInterfaces.IClientServices)

        Dim data As ClientInterfaces.UpdateData
        Dim retries As Integer
        While True
            ' The counter starts at 0 and is raised only on failure, so up to four attempts are
            ' made back to back before giving up.
            If retries > 3 Then
                Log.Warn("Max retry count exceeded.")
                Return
            End If

            Try
                data = service.GetUpdateData(UpdateServices.CurrentVersion)
            Catch ex As Exception
                retries += 1
                Log.Warn("Unable to get update data from server.", ex)
                Continue While
            End Try
            Exit While
        End While

        ServiceHost.Run()

        ' The downloaded data goes to an UpdateDownloader, whose Invoke starts or replaces the
        ' shared package download.
        Dim invoker As IRemoteInvoker = RemotePlayerComponentFactory.CreateComponent(Of IRemoteInvoker, UpdateDownloader)()

        invoker.Invoke(data)
    End Sub

End Class
