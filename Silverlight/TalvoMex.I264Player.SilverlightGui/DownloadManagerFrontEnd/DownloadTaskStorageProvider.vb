' Gives access to the shared DownloadTaskStorage through a lazy import filled by the composition
' manager, so the storage is created only when Instance is first read. In design mode the import
' is replaced with a Lazy that yields Nothing, so Instance returns Nothing there.
Imports TalvoMex.I264Player.SilverlightGui.DownloadManagerFrontEnd
Imports System.Windows.Browser
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host
Imports System.ComponentModel.Composition
Imports System.ComponentModel
Imports System.ComponentModel.Contracts
Imports TalvoMex.I264Player.SilverlightGui.Profile
Imports System.Windows
Imports TalvoMex.Common.View.Contracts
Imports TalvoMex.I264Player.SilverlightGui.Interop
Imports System.Observable
Imports System.Reactive
Imports System.CoreEx
Imports System.Interactive
Imports Newtonsoft.Json

Namespace DownloadManagerFrontEnd
Public Class DownloadTaskStorageProvider
    <Import()>
    Property ImportedInstance As Lazy(Of DownloadTaskStorage)

    Public ReadOnly Property Instance As DownloadTaskStorage
        Get
            Return ImportedInstance.Value
        End Get
    End Property

    Public Sub New()
        CompositionManager.SatisfyImports(Me)
        If Utils.IsDesignMode Then
            ImportedInstance = New Lazy(Of DownloadTaskStorage)(
            Function()
                Return Nothing
            End Function)
        End If
    End Sub

End Class
End Namespace
