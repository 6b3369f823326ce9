Imports System.IO
Imports System.Runtime.InteropServices
Imports System.ComponentModel

''' <summary>
''' Provides a native implementation of open and save file dialogs.
''' </summary>
Public NotInheritable Class CommonDialogs

#Region " Win32 Constants "

    Private Const OFN_ENABLETEMPLATEHANDLE As Integer = &H80
    Private Const OFN_ENABLEINCLUDENOTIFY As Integer = &H400000
    Private Const OFN_NODEREFERENCELINKS As Integer = &H100000
    Private Const OFN_EXTENSIONDIFFERENT As Integer = &H400
    Private Const OFN_SHAREFALLTHROUGH As Integer = 2
    Private Const OFN_NOTESTFILECREATE As Integer = &H10000
    Private Const OFN_NOREADONLYRETURN As Integer = &H8000
    Private Const OFN_ALLOWMULTISELECT As Integer = &H200
    Private Const OFN_OVERWRITEPROMPT As Integer = 2
    Private Const OFN_NONETWORKBUTTON As Integer = &H20000
    Private Const OFN_FORCESHOWHIDDEN As Integer = &H10000000
    Private Const OFN_DONTADDTORECENT As Integer = &H2000000
    Private Const OFN_EX_NOPLACESBAR As Integer = 1
    Private Const OFN_ENABLETEMPLATE As Integer = &H40
    Private Const OFN_PATHMUSTEXIST As Integer = &H800
    Private Const OFN_FILEMUSTEXIST As Integer = &H1000
    Private Const OFN_HIDEREADONLY As Integer = 4
    Private Const OFN_ENABLESIZING As Integer = &H800000
    Private Const OFN_CREATEPROMPT As Integer = &H2000
    Private Const OFN_SHARENOWARN As Integer = 1
    Private Const OFN_NOLONGNAMES As Integer = &H40000
    Private Const OFN_NOCHANGEDIR As Integer = 8
    Private Const OFN_SHAREAWARE As Integer = &H4000
    Private Const OFN_NOVALIDATE As Integer = &H100
    Private Const OFN_ENABLEHOOK As Integer = &H20
    Private Const OFN_SHAREWARN As Integer = 0
    Private Const OFN_LONGNAMES As Integer = &H200000
    Private Const OFN_SHOWHELP As Integer = &H10
    Private Const OFN_READONLY As Integer = 1
    Private Const OFN_EXPLORER As Integer = &H80000


#End Region

#Region " Structures "

    ''' <summary>
    ''' Represents the settings which can be used for open and save dialogs.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Private Structure OpenFileName
        Public structSize As Integer
        Public dlgOwner As IntPtr
        Public instance As IntPtr
        Public filter As String
        Public customFilter As String
        Public maxCustFilter As Integer
        Public filterIndex As Integer
        Public file As String
        Public maxFile As Integer
        Public fileTitle As String
        Public maxFileTitle As Integer
        Public initialDir As String
        Public title As String
        Public flags As Integer
        Public fileOffset As Short
        Public fileExtension As Short
        Public defExt As String
        Public custData As IntPtr
        Public hook As IntPtr
        Public templateName As String
        Public reservedPtr As IntPtr
        Public reservedInt As Integer
        Public flagsEx As Integer
    End Structure

#End Region

    ''' <summary>
    ''' This is a class, so passing it ByVal hands a pointer to the marshaled copy to
    ''' SHBrowseForFolder.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Class BROWSEINFO
        Public hwndOwner As IntPtr
        Public pidlRoot As IntPtr
        Public pszDisplayName As IntPtr
        Public lpszTitle As String
        Public ulFlags As Integer
        Public lpfn As IntPtr
        Public lParam As IntPtr
        Public iImage As Integer
    End Class

#Region " Delegates "

    ''' <summary>
    ''' Calls an open or save dialog.
    ''' </summary>
    Private Delegate Function DialogFunction(ByRef ofn As OpenFileName) As Boolean

#End Region

#Region " Win32 Methods "

    ''' <summary>
    ''' Displays an open file dialog.
    ''' </summary>
    <DllImport("Comdlg32.dll", EntryPoint:="GetOpenFileNameW", CharSet:=CharSet.Unicode)> _
    Private Shared Function GetOpenFileName(<[In](), Out()> ByRef ofn As OpenFileName) As Boolean
    End Function

    ''' <summary>
    ''' Displays a save file dialog.
    ''' </summary>
    <DllImport("Comdlg32.dll", EntryPoint:="GetSaveFileNameW", CharSet:=CharSet.Unicode)> _
    Private Shared Function GetSaveFileName(<[In](), Out()> ByRef ofn As OpenFileName) As Boolean
    End Function

    ''' <summary>
    ''' Displays a folder browser dialog.
    ''' </summary>
    <DllImport("shell32.dll", CharSet:=CharSet.Auto)> _
    Public Shared Function SHBrowseForFolder(<[In]()> ByVal lpbi As BROWSEINFO) As IntPtr
    End Function

    ''' <summary>
    ''' pszPath must point to a caller buffer of at least 260 characters.
    ''' </summary>
    <DllImport("shell32.dll", CharSet:=CharSet.Auto)> _
    Public Shared Function SHGetPathFromIDList(ByVal pidl As IntPtr, ByVal pszPath As IntPtr) As [Boolean]
    End Function

    ''' <summary>
    ''' The returned HRESULT is ignored by callers here, and ppidl is tested for zero instead.
    ''' </summary>
    <DllImport("shell32.dll")> _
    Public Shared Function SHGetSpecialFolderLocation(ByVal hwnd As IntPtr, ByVal csidl As Integer, ByRef ppidl As IntPtr) As Integer
    End Function

#End Region

    ''' <summary>
    ''' Shared worker for both file dialogs. A null or empty filter throws ArgumentException, and a
    ''' missing targetFunction throws ArgumentNullException. Returns Nothing when the dialog call
    ''' returns False, as on cancel.
    ''' </summary>
    Private Shared Function ShowOpenSaveDialog(ByVal filter As String, ByVal defaultFile As String, ByVal owner As System.Windows.Forms.IWin32Window, ByVal flags As Integer, ByVal targetFunction As DialogFunction) As String
        If String.IsNullOrEmpty(filter) Then Throw New ArgumentException("filter is nothing or empty.", "filter")
        If targetFunction Is Nothing Then Throw New ArgumentNullException("targetFunction", "targetFunction is nothing.")
        Dim ofName As New OpenFileName()
        ' The dialog reads structSize first, so it must be the marshaled size of the whole
        ' structure, including the trailing reserved and flagsEx fields.
        ofName.structSize = Marshal.SizeOf(ofName)
        ' Pairs go from pipe-separated to null-separated, plus one extra null so the list ends in
        ' two. For example, "Text files|*.txt" becomes "Text files\0*.txt\0" before the
        ' marshaler's own terminator.
        ofName.filter = filter.Replace("|", Convert.ToChar(0)) & Convert.ToChar(0)
        ' The dialog writes the chosen path into this buffer. With a null defaultFile it holds 260
        ' nulls; PadRight does not shorten a longer defaultFile.
        ofName.file = If(defaultFile, String.Empty).PadRight(260, Convert.ToChar(0))
        ofName.maxFile = ofName.file.Length
        ' A VB array bound of 260 gives 261 elements, so maxFileTitle is 261.
        ofName.fileTitle = New String(New Char(260) {})
        ofName.maxFileTitle = ofName.fileTitle.Length
        ofName.flags = flags
        ' Without an owner, dlgOwner stays IntPtr.Zero and the dialog has no owner window.
        If owner IsNot Nothing Then ofName.dlgOwner = owner.Handle
        ' ofName is passed ByRef with In/Out, so file comes back holding the dialog's chosen path.
        If targetFunction.Invoke(ofName) Then
            Return ofName.file.Trim()
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Displays a native open file dialog.
    ''' </summary>
    ''' <param name="filter">
    ''' A string containing the file type filter with the following format: DescriptionFile Name or Pattern. For example, Text files|*.txt|All files|*.* .
    ''' </param>
    ''' <param name="defaultFile">
    ''' A filename containing the default file selected in the file dialog box.
    ''' </param>
    ''' <param name="owner">
    ''' The owner window of this dialog, such as a System.Windows.Forms.Form.
    ''' </param>
    ''' <returns>
    ''' Returns a filename containing the file selected in the file dialog box.
    ''' </returns>
    Public Shared Function ShowOpen(ByVal filter As String, ByVal defaultFile As String, ByVal owner As System.Windows.Forms.IWin32Window) As String
        ' The open dialog requires an existing folder and file and hides the read-only check box.
        Return ShowOpenSaveDialog(filter, defaultFile, owner, OFN_FILEMUSTEXIST Or OFN_PATHMUSTEXIST Or OFN_HIDEREADONLY, New DialogFunction(AddressOf GetOpenFileName))
    End Function

    ''' <summary>
    ''' Displays a native save file dialog.
    ''' </summary>
    ''' <param name="filter">
    ''' A string containing the file type filter with the following format: DescriptionFile Name or Pattern. for example, Text files|*.txt|All files|*.* .
    ''' </param>
    ''' <param name="defaultFile">
    ''' A filename containing the default file selected in the file dialog box.
    ''' </param>
    ''' <param name="owner">
    ''' The owner window of this dialog, such as a System.Windows.Forms.Form.
    ''' </param>
    ''' <returns>
    ''' Returns a filename containing the file selected in the file dialog box.
    ''' </returns>
    Public Shared Function ShowSave(ByVal filter As String, ByVal defaultFile As String, ByVal owner As System.Windows.Forms.IWin32Window) As String
        ' The save dialog asks before replacing an existing file, and applies no existence checks.
        Return ShowOpenSaveDialog(filter, defaultFile, owner, OFN_OVERWRITEPROMPT, New DialogFunction(AddressOf GetSaveFileName))
    End Function

    ''' <summary>
    ''' Displays a native folder browser dialog.
    ''' </summary>
    ''' <param name="description">The description to display in the dialog.</param>
    ''' <param name="showNewFolderButton">Indicating whether the New Folder button should be shown.</param>
    ''' <param name="rootFolder">A Environment.SpecialFolder number that represents the root folder.</param>
    ''' <param name="ownerWindow">The owner window for this folder browser dialog.</param>
    Public Shared Function BrowseForFolder(ByVal description As String, ByVal showNewFolderButton As Boolean, ByVal rootFolder As Environment.SpecialFolder, ByVal ownerWindow As System.Windows.Forms.IWin32Window) As String
        Dim windowHandle As IntPtr = (If(ownerWindow IsNot Nothing, ownerWindow.Handle, IntPtr.Zero))
        Dim rootFolderId As IntPtr = IntPtr.Zero
        Dim result As String = Nothing
        Dim pidlSelected As IntPtr = IntPtr.Zero
        Dim hDisplayName As IntPtr = IntPtr.Zero
        Dim hPath As IntPtr = IntPtr.Zero


        ' Environment.SpecialFolder values are passed as CSIDL numbers. If the root cannot be
        ' resolved, the desktop (CSIDL 0) is used, and only then does this throw.
        CommonDialogs.SHGetSpecialFolderLocation(windowHandle, rootFolder, rootFolderId)
        If rootFolderId = IntPtr.Zero Then
            CommonDialogs.SHGetSpecialFolderLocation(windowHandle, &H0, rootFolderId)
            If rootFolderId = IntPtr.Zero Then
                Throw New InvalidOperationException("FolderBrowserDialogNoRootFolder")
            End If
        End If

        Dim flags As Integer = CommonDialogs.OFN_ENABLETEMPLATE
        If Not showNewFolderButton Then
            flags += CommonDialogs.OFN_ALLOWMULTISELECT
        End If

        Try
            Dim myBrowser As New CommonDialogs.BROWSEINFO()
            ' Each buffer is 260 characters, for example 520 bytes when SystemDefaultCharSize is
            ' 2.
            hDisplayName = Marshal.AllocCoTaskMem(260 * Marshal.SystemDefaultCharSize)
            hPath = Marshal.AllocCoTaskMem(260 * Marshal.SystemDefaultCharSize)
            myBrowser.pidlRoot = rootFolderId
            myBrowser.hwndOwner = windowHandle
            myBrowser.pszDisplayName = hDisplayName
            myBrowser.lpszTitle = description
            myBrowser.ulFlags = flags
            myBrowser.lParam = IntPtr.Zero
            myBrowser.iImage = 0

            ' Zero means the user cancelled, and result then stays Nothing.
            pidlSelected = CommonDialogs.SHBrowseForFolder(myBrowser)
            If pidlSelected <> IntPtr.Zero Then
                CommonDialogs.SHGetPathFromIDList(pidlSelected, hPath)
                ' Reads up to the first null written by SHGetPathFromIDList.
                result = Marshal.PtrToStringAuto(hPath)
            End If
        Finally
            ' rootFolderId is never zero here, because the zero case throws before Try.
            Marshal.FreeCoTaskMem(rootFolderId)

            If pidlSelected <> IntPtr.Zero Then
                ' The shell allocates the returned item list with the COM task allocator, so it is
                ' released with FreeCoTaskMem.
                Marshal.FreeCoTaskMem(pidlSelected)
            End If

            If hPath <> IntPtr.Zero Then
                Marshal.FreeCoTaskMem(hPath)
            End If

            If hDisplayName <> IntPtr.Zero Then
                Marshal.FreeCoTaskMem(hDisplayName)
            End If
        End Try

        Return result
    End Function

End Class
