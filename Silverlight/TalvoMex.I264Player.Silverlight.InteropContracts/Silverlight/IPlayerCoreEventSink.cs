/*
 * Callbacks that the player core makes into the Silverlight side, registered through
 * IPlayerCore.SetEventSink. They report state changes, track updates, font list results, periodic
 * play status and buffer progress, mouse moves and double-clicks over the video area, and the
 * trial time limit.
 */
namespace TalvoMex.I264Player.Silverlight.InteropContracts.Silverlight
{
    public interface IPlayerCoreEventSink
    {
        void OnFullScreenVideoAreaMouseMove();
        void OnStateChanged(PlayerState oldValue, PlayerState newValue);
        void OnTrackInfoUpdated(string audioTracks, string subtitleTracks, int currentAudioTrackId, int currentSubtitleTrackId);

        void OnGotFontList(string fontList);
        void OnVideoAreaDoubleClick();

        /// <summary>
        /// 定期从引擎中更新消息
        /// </summary>
        void UpdatePlayStatus(double position, int downloadSpeed, bool downloadCompleted);

        /// <summary>
        /// progress: 0.0 - 1.0
        /// </summary>
        void UpdateBufferProgress(double progress);

        void OnTrialModeTimeLimitExceeded();
    }
}
