/*
 * A single host setting holding the download speed limit, in KBPS.
 */
namespace TalvoMex.I264Player.Silverlight.InteropContracts.Host
{
    public interface INetworkSettings
    {
        int DownloadSpeedLimitKBPS { get; set; }
    }
}
