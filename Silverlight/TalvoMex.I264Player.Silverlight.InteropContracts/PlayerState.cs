/*
 * Player states, read through IPlayerCore.State and passed to the sink's OnStateChanged.
 */
namespace TalvoMex.I264Player.Silverlight.InteropContracts
{
    public enum PlayerState
    {
        VideoNotOpened,
        Opening,
        Playing,
        Paused,
        Stopped,
        Buffering,
        Disposed,
        OpeningAD,
        PlayingAD,
    }
}
