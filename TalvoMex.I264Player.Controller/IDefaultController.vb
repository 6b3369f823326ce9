Imports TalvoMex.I264Player.Common.Interfaces

''' <summary>
''' Interface for default controller.
''' </summary>
Public Interface IDefaultController
    Inherits IPlayerController

    ''' <summary>
    ''' All tasks created by the controller.
    ''' </summary>
    ReadOnly Property DownloadTasks As IEnumerable(Of IDownloadTask)

    ''' <summary>
    ''' Creates a download task for a given URL. In case download is initiated twice for the same URL,
    ''' the same task object must be returned. This allows to display a single download UI element
    ''' for such tasks.
    ''' </summary>
    Function DownloadUrl(ByVal url As String) As IDownloadTask

    ''' <summary>
    ''' Creates a <see cref="IPlayListItem" /> given file URL.
    ''' </summary>
    Function CreatePlayListItem(ByVal url As String) As IPlayListItem

End Interface
