/*
 * Controls whether files dragged onto the window are accepted. While Enabled is set, OnDrop
 * delivers each drop as a sequence of strings.
 */
using System;
using System.Collections.Generic;

namespace TalvoMex.I264Player.Silverlight.InteropContracts.Host
{
    public interface IDropFileServices
    {
        /// <summary>
        /// 可以通过这个属性控制是否允许框架伸展用户从外部(例如桌面,文件夹)直接拖动文件到应用程序的窗口内的行为.
        /// </summary>
        bool Enabled { get; set; }

        /// <summary>
        /// 监听文件拖动进入应用程序的事件. 请注意, 这个事件只有在这边的实现者激活enabled属性之后才会触发.
        /// </summary>
        IObservable<IEnumerable<string>> OnDrop { get; }
    }
}
