using System;
using System.Collections.Generic;

namespace TalvoMex.I264Player.Silverlight.InteropContracts.Host
{
	/// <summary>
	/// 保存一些杂项的服务
	/// </summary>
    public interface IMiscServices
    {
        /// <summary>
        /// Returns the arguments this instance started with. Later instances deliver theirs through
        /// GetStartupNextInstanceObservable instead.
        /// </summary>
        string[] GetCommandLine();

        /// <summary>
        /// 监听Startup Next Instance事件. 有新的Instance启动之后就会触发这个事件.
        /// </summary>
        IObservable<IEnumerable<string>> GetStartupNextInstanceObservable();

        /// <summary>
        /// 显示调试UI
        /// </summary>
        void ShowDebugUI();

        /// <summary>
        /// 启动指定的文件/URL. (等价于windows上的ShellExecute)
        /// </summary>
        void LaunchFileOrUrl(string fileOrUrl);

        /// <summary>
        /// 从我们的服务器上更新最新影片的时间戳
        /// </summary>
        IObservable<long> UpdateLatestMovieTimestampAsync();

        /// <summary>
        /// 服务器上最新影片的时间戳, 单位为秒. 如果失败, 为0.
        /// </summary>
        long RecordedMovieTimestamp { get; }
    }
}
