namespace TalvoMex.I264Player.Silverlight.InteropContracts.Host
{
    /// <summary>
    /// 简易的Log对象
    /// </summary>
    public interface ILogSimple
    {
        /// <summary>
        /// 以Warning级别记录一条信息.
        /// </summary>
        void Warning(string message);

        /// <summary>
        /// 以Error级别记录一条信息
        /// </summary>
        void Error(string message);

        /// <summary>
        /// 以Info级别记录一条信息
        /// </summary>
        void Info(string message);

        /// <summary>
        /// 以Debug级别记录一条信息
        /// </summary>
        void Debug(string message);
    }

    /// <summary>
    /// 一个最简单的log管理器
    /// </summary>
    public interface ILogManager
    {
        /// <summary>
        /// 获得默认的Log对象
        /// </summary>
        ILogSimple DefaultLog { get; }
    }
}
