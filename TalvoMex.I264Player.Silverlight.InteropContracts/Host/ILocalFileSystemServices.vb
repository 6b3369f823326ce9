Imports System.IO
Imports System.Runtime.InteropServices.Automation

Imports CT.Application.Common

Namespace Host

    ''' <summary>
    ''' Actuall it's not about local file system, but the local file system of the client.
    ''' </summary>
    Public Interface ILocalFileSystemServices
        ''' <param name="filter">The filter only supports one glob, such as "*.msi".</param>
        Function BrowseForFile(ByVal filter As String) As String


        ''' <summary>
        ''' The save counterpart of BrowseForFile. The suggested file name is passed separately from
        ''' the filter.
        ''' </summary>
        Function BrowseForSaveFile(ByVal filter As String, ByVal defaultFileName As String) As String


        ''' <returns>Returns Nothing if the user hit the "Cancel" button. Else returns the path of the selected directory.</returns>
        Function BrowseForDirectory() As String


        'This method requires the FILESYSTEM_SERVICES_OPENEXPLORER privilege.
        Sub OpenFileContainingFolder(ByVal fileName As String)


        ''' <summary>
        ''' Paths are plain strings throughout this contract, so no file handle or stream crosses
        ''' the host boundary.
        ''' </summary>
        Function FileExists(ByVal fileName As String) As Boolean

        ''' <summary>
        ''' The owner of the dialogs above.
        ''' </summary>
        ReadOnly Property MainWindow() As System.Windows.Forms.IWin32Window

    End Interface
End Namespace
