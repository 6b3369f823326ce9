/*
 * Exposes a single Save call for the host's settings.
 */
namespace TalvoMex.I264Player.Silverlight.InteropContracts.Host
{
    public interface ISettingManager
    {

        void Save();
    }
}
