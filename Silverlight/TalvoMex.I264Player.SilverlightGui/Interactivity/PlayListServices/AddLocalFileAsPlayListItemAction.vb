' Lets the user browse for a local file and turns the chosen file into a single playlist item. The
' download manager's own movie extension gets special handling: such files become URL items with
' an i264-local scheme, and all other files become direct items.
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host
Imports TalvoMex.I264Player.SilverlightGui.Interop
Imports TalvoMex.I264Player.SilverlightGui.PlayListServices

Namespace Interactivity.PlayListServices
Public Class AddLocalFileAsPlayListItemAction
    Inherits AddPlayListItemActionBase

    Private _i264MovieExtension As String

    Protected Overrides Function GetItems(ByVal parameter As Object) As System.Collections.Generic.IEnumerable(Of IPlayListItem)
        ' The extension is looked up lazily on the first call. It is looked up again on later
        ' calls while the lookup keeps returning empty.
        If String.IsNullOrEmpty(_i264MovieExtension) Then
            _i264MovieExtension = ServiceManager.GetService(Of IDownloadManager)().LocalMovieExtension
        End If
        Dim item As IPlayListItem = Nothing
        ' The filter has the form description|patterns. The download manager's extension is
        ' appended as one more wildcard after the common video and audio types.
        Dim fileLoc As String = ServiceManager.GetService(Of ILocalFileSystemServices)().BrowseForFile(
            String.Format("{0}|*.avi;*.mp4;*.mkv;*.flv;*.ts;*.m2ts;*.vob;*.rm;*.rmvb;*.mov;*.wmv;*.qt;*.amr;*.3gp;*.ogm;*.mpg;*.mpeg;*{1}", My.Resources.Strings.String_MediaFiles, _i264MovieExtension))
        ' A cancelled dialog returns Nothing rather than an empty sequence.
        If String.IsNullOrEmpty(fileLoc) Then
            Return Nothing
        End If
        If String.Equals(_i264MovieExtension, System.IO.Path.GetExtension(fileLoc), StringComparison.InvariantCultureIgnoreCase) Then
            item = New UrlPlayListItem(
                System.IO.Path.GetFileNameWithoutExtension(fileLoc),
                "i264-local:///" + fileLoc)
        Else
            item = New DirectPlayListItem(
                System.IO.Path.GetFileName(fileLoc),
                fileLoc)
        End If

        Return {item}
    End Function
End Class
End Namespace
