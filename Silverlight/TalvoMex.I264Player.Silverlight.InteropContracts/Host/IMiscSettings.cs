/*
 * A single host setting that switches new-movie notifications.
 */
namespace TalvoMex.I264Player.Silverlight.InteropContracts.Host
{
    public interface IMiscSettings
    {
        bool EnableNewMovieNotification { get; set; }
    }
}
