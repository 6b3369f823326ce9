/*
 * Accepts the host service provider either as a typed IHostServiceProvider or as a raw
 * ScriptObject.
 */
using System.Windows.Browser;
using TalvoMex.I264Player.Silverlight.InteropContracts.Host;

namespace TalvoMex.I264Player.Silverlight.InteropContracts.Silverlight
{
    public interface IServiceConsumer
    {
        void SetServiceProvider(IHostServiceProvider provider);
        void SetServiceProvider(ScriptObject provider);
    }
}
