Imports System
Imports System.IO

Imports TalvoMex.I264Player.Common.Interfaces

Namespace Host

    ''' <summary>
    ''' CreateTaskAsync returns nothing. The new task reaches the caller only through the observer.
    ''' </summary>
    Public Interface IDownloadManager
        Sub CreateTaskAsync(ByVal url As String, ByVal observer As IObserver(Of IDownloadTaskInterop))

        ReadOnly Property LocalMovieExtension() As String
    End Interface

    ''' <summary>
    ''' Extends IDownloadTask with completion and copy operations that report through observables.
    ''' </summary>
    Public Interface IDownloadTaskInterop
        Inherits IDownloadTask


        ''' <summary>
        ''' Emits Object, so subscribers should react to the notification itself and not rely on its
        ''' value.
        ''' </summary>
        Function GetDownloadCompleted() As IObservable(Of Object)

        ''' <summary>
        ''' This function will save the file to the given file name. If the download is completed, it will just copy the
        ''' completed file.  
        ''' </summary>
        ''' <returns>The observable object will emit one of these values: nothing, 0, 1, 2.
        ''' If nothing is emitted, the download is completed already before we start copying the file.
        ''' If 0 is emitted, the copy has completed.
        ''' If 1 is emitted, the download completed(copy will start soon).
        ''' If 2 is emitted, the copy has failed.</returns>
        Function SaveAsAsync(ByVal fileName As String) As IObservable(Of Object)
    End Interface

End Namespace
