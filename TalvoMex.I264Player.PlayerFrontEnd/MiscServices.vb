Imports Microsoft.VisualBasic.ApplicationServices
Imports TalvoMex.I264Player.Common.Interfaces
Imports TalvoMex.I264Player.Silverlight.Hosting
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host
Imports System.Linq

Public Class MiscServices
    Inherits DispatchObjectImplementerBase
    Implements IMiscServices

#Region "Private Fields"

    ''' <summary>
    ''' WithEvents binds the StartupNextInstance handler below to whatever controller is assigned.
    ''' </summary>
    Private WithEvents _controller As IPlayerController
    ''' <summary>
    ''' Relays the command lines of later launches to subscribers; the same instance is returned
    ''' from every GetStartupNextInstanceObservable call.
    ''' </summary>
    Private _observable As New GenericObservable(Of IEnumerable(Of String))

#End Region

#Region "Public Constructors"

    Public Sub New(ByVal controller As IPlayerController)
        If controller Is Nothing Then
            Throw New ArgumentNullException("controller", "controller is nothing.")
        End If

        Me._controller = controller
    End Sub

#End Region

#Region "Public Methods"

    Public Function GetCommandLine() As String() Implements IMiscServices.GetCommandLine
        ' Skip(1) drops the executable path, e.g. "player.exe a.mp4 -x" gives {"a.mp4", "-x"}; a
        ' start with no arguments gives an empty array.
        Return Environment.GetCommandLineArgs().Skip(1).ToArray()
    End Function

    Public Function GetStartupNextInstanceObservable() As IObservable(Of IEnumerable(Of String)) Implements IMiscServices.GetStartupNextInstanceObservable
        Return Me._observable
    End Function

#End Region

#Region "Public Properties"

    Public ReadOnly Property Controller() As IPlayerController
        Get
            Return Me._controller
        End Get
    End Property

#End Region

#Region "Private Methods"

    Private Sub _controller_StartupNextInstance(ByVal sender As System.Object, ByVal e As StartupNextInstanceEventArgs) Handles _controller.StartupNextInstance
        ' Forwards the arguments passed to a second launch of the program, so this running
        ' instance can act on them.
        Me._observable.SendNext(e.CommandLine)
    End Sub

#End Region

#Region "Methods"

    Public Sub ShowDebugUI() Implements IMiscServices.ShowDebugUI
        Me._controller.DisplayDebugUI()
    End Sub

    Public Sub LaunchFileOrUrl(ByVal fileOrUrl As String) Implements IMiscServices.LaunchFileOrUrl
        If String.IsNullOrEmpty(fileOrUrl) Then
            Throw New ArgumentException("fileOrUrl is nothing or empty.", "fileOrUrl")
        End If

        Log.DebugFormat("LaunchFileOrUrl: ""{0}""", fileOrUrl)
        ' On Windows, Process.Start with a single string lets the shell open the file or URL with
        ' its associated program.
        If Common.Utils.IsRunningOnWindows Then
            System.Diagnostics.Process.Start(fileOrUrl)
        Else
            ' Mono starts no file or URL by itself; the desktop's opener opens it.
            System.Diagnostics.Process.Start("xdg-open", """" & fileOrUrl & """")
        End If
    End Sub

#End Region

#Region "IMiscServices Members"

    Public Function UpdateLatestMovieTimestampAsync() As IObservable(Of Long) Implements IMiscServices.UpdateLatestMovieTimestampAsync
        ' A new observable is created per call; SendOnceOnly is set before SendValueAsync starts
        ' the fetch, and the observable is returned while that fetch may still be running.
        Dim res As New AsyncGetValueSynchonizedGenericObservable(Of Long)(AddressOf NewMovieNotification.NewMovieChecker.UpdateLatestMovieTimestamp)
        res.SendOnceOnly = True
        res.SendValueAsync()
        Return res
    End Function

    Public ReadOnly Property RecordedMovieTimestamp() As Long Implements IMiscServices.RecordedMovieTimestamp
        Get
            ' Reads the stored timestamp synchronously, without the update that
            ' UpdateLatestMovieTimestampAsync performs.
            Return NewMovieNotification.NewMovieChecker.GetRecordedTimestamp()
        End Get
    End Property

#End Region
End Class
