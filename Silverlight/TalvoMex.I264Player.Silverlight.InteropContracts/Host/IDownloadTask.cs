using System;
using System.Runtime.InteropServices.Automation;
using TalvoMex.I264Player.Silverlight.InteropContracts;

namespace TalvoMex.I264Player.Silverlight.InteropContracts.Host
{
    /// <summary>
    /// 表示一个下载任务. 
    /// </summary>
    public interface IDownloadTask : IDisposable
    {
        /// <summary>
        /// 这个下载任务的起始下载URL
        /// </summary>
        string Url { get; }

        /// <summary>
        /// 下载进度. 范围是0.0-1.0
        /// </summary>
        double Progress { get; }

        /// <summary>
        /// 下载速度. 单位是byte/sec
        /// </summary>
        int Speed { get; }

        /// <summary>
        /// 文件的大小. -1标识未知
        /// </summary>
        long Size { get; }

        /// <summary>
        /// 该task的显示名称, 如果不是GBK编码的, 这将会是null...
        /// </summary>
        string DisplayName { get; set; }

        /// <summary>
        /// Blocking save. IDownloadTaskInterop.SaveAsAsync is the observable form.
        /// </summary>
        void SaveAs(string targetFileName);

        /// <summary>
        /// The task is IDisposable, so release it when it is no longer needed.
        /// </summary>
        event EventHandler DownloadCompleted;
    }

    /// <summary>
    /// Adds observable forms of the completion event and of SaveAs, for callers that consume
    /// IObservable across the interop boundary.
    /// </summary>
    public interface IDownloadTaskInterop : IDownloadTask
    {
        IObservable<object> GetDownloadCompleted();

        IObservable<object> SaveAsAsync(string fileName);
    }
}
