using System.Windows.Browser;

namespace TalvoMex.I264Player.Silverlight.InteropContracts.Host
{
    /// <summary>
    /// 提供各种服务给Silverlight端, 并提供IFramework这个服务让Silverlight端自己获得其他服务. 
    /// 但是为了防止Silverlight端可能会获得不该获得的服务, 我们把设计辨认服务的职责都放在了这一层.
    /// </summary>
    public interface IHostServiceProvider
    {
        /// <summary>
        /// 返回指定的服务. 有可能返回null.
        /// </summary>
        ScriptObject GetService(string serviceName);
    }
}
