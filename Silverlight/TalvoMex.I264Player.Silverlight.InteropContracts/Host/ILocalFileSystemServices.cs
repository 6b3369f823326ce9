namespace TalvoMex.I264Player.Silverlight.InteropContracts.Host
{
    /// <summary>
    /// The browse methods signal a cancelled dialog with either null or an empty string. Test the
    /// result with string.IsNullOrEmpty before using it.
    /// </summary>
    public interface ILocalFileSystemServices
    {
        /// <summary>
        /// 打开Browse For File对话框, 并返回用户选择的文件名.
        /// 如果用户没选择, 则返回null或者空字符串.
        /// </summary>
        string BrowseForFile(string filter);

        /// <summary>
        /// 打开Browse For Save File对话框, 并返回用户选择的文件名.
        /// 如果用户没选择, 则返回null或者空字符串.
        /// </summary>
        string BrowseForSaveFile(string filter, string defaultFileName);

        /// <summary>
        /// 打开浏览目录对话框, 用户选择一个目录之后, 返回该目录.
        /// 如果没选择, 则返回null或者空字符串.
        /// </summary>
        string BrowseForDirectory();

        /// <summary>
        /// 打开该文件对应的系统文件夹.
        /// </summary>
        void OpenFileContainingFolder(string fileName);

        /// <summary>
        /// 这个文件是否存在?
        /// </summary>
        bool FileExists(string fileName);
    }
}
