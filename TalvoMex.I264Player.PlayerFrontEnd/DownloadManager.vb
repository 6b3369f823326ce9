' Exposes the player controller's downloads to the host. CreateTaskAsync checks its arguments on
' the caller's thread, then on a thread-pool thread asks the controller for a download task, wraps
' it in a DownloadTaskInterop and hands it to the observer. Every observer callback therefore runs
' on a pool thread, not on the caller's thread.
Imports System.Threading
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Silverlight.Hosting
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host

Class DownloadManager
    Inherits DispatchObjectImplementerBase
    Implements IDownloadManager

    Private _controller As Common.Interfaces.IPlayerController
    Public Sub New(controller As Common.Interfaces.IPlayerController)
        If (controller Is Nothing) Then
            Throw New ArgumentNullException("controller", "controller is nothing.")
        End If
        _controller = controller
    End Sub

    Public ReadOnly Property Controller() As Common.Interfaces.IPlayerController
        Get
            Return _controller
        End Get
    End Property

    ''' <summary>
    ''' Bad arguments throw at once to the caller; failures from the controller or the wrapper
    ''' constructor reach the observer only as OnError.
    ''' </summary>
    Public Sub CreateTaskAsync(url As String, observer As IObserver(Of IDownloadTaskInterop)) Implements IDownloadManager.CreateTaskAsync
        If String.IsNullOrEmpty(url) Then
            Throw New ArgumentException("url is nothing or empty.", "url")
        End If
        If observer Is Nothing Then
            Throw New ArgumentNullException("observer", "observer is nothing.")
        End If
        ThreadPool.QueueUserWorkItem(
            Sub()
                Try
                    Dim interop As IDownloadTaskInterop = New DownloadTaskInterop(_controller.DownloadUrl(url))
                    ' An exception thrown by the observer's own OnNext is only logged, so a
                    ' delivered task is never followed by OnError, and OnCompleted still follows.
                    Try
                        observer.OnNext(interop)
                    Catch ex As Exception
                        Me.Log.Error("OnNext failed: ", ex)
                    End Try
                Catch ex As Exception
                    Me.Log.Error("CreateTaskAsync:" + ex.ToString())
                    ' On failure the observer receives OnError only; OnCompleted below is skipped.
                    observer.OnError(ex)
                    Return
                End Try
                observer.OnCompleted()
            End Sub
        )
    End Sub

    Public ReadOnly Property LocalMovieExtension() As String Implements IDownloadManager.LocalMovieExtension
        Get
            Return _controller.LocalMovieExtension
        End Get
    End Property
End Class
