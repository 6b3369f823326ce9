using System;

namespace TalvoMex.I264Player.Silverlight.InteropContracts.Host
{
    public interface IDownloadManager
    {
        /// <summary>
        /// 创建一个下载任务. 如果创建成功, 将通过observer来返回一个IDownloadTaskInterop对象. 
        /// 如果创建失败, 比如URL无效等, 则OnError会被调用.
        /// </summary>
        void CreateTaskAsync(string url, IObserver<IDownloadTaskInterop> observer);

        /// <summary>
        /// Extension the host uses for local movie files. Compare file names against it rather than
        /// a fixed extension.
        /// </summary>
        string LocalMovieExtension { get; }
    }
}
