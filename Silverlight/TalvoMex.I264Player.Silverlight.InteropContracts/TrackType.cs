/*
 * Separates audio from subtitle tracks in TrackInfo.
 */
namespace TalvoMex.I264Player.Silverlight.InteropContracts
{
    public enum TrackType
    {
        Audio = 0,
        Subtitle = 1
    }
}
