Namespace Interfaces

    ''' <summary>
    ''' Provides access to the progress and results of an asynchronous download operation.
    ''' </summary>
    Public Interface IDownloadTask
        Inherits IDisposable

        ''' <summary>
        ''' The task is disposable, so whoever creates it must dispose it.
        ''' </summary>
        ReadOnly Property Url() As String

        ''' <summary>
        ''' Gets total downloaded percentage of the file.
        ''' </summary>
        ReadOnly Property Progress() As Double

        ''' <summary>
        ''' Gets current download speed.
        ''' </summary>
        ReadOnly Property Speed() As Integer

        ''' <summary>
        ''' Gets the total file size, in bytes.
        ''' </summary>
        ''' <remarks>The property returns zero until
        ''' the target file is created and size of the file is
        ''' identified.</remarks>
        ReadOnly Property Size() As Long


        ''' <summary>
        ''' Gets or sets the display name.
        ''' </summary>
        Property DisplayName() As String

        ''' <summary>
        ''' Size stays zero until the target file exists, so callers should treat zero as unknown
        ''' and not as an empty file.
        ''' </summary>
        Sub SaveAs(targetFileName As String)

        ''' <summary>
        ''' Occurs when completed the downloading target file.
        ''' </summary>
        Event DownloadCompleted As EventHandler

    End Interface

End Namespace
