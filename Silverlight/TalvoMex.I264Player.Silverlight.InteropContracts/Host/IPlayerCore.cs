/*
 * Control surface for the host's media player. The Silverlight side starts playback with PlayUrl,
 * then adjusts position, volume, tracks, picture, rotation and subtitle settings, and reads the
 * player's state. Callbacks go to the IPlayerCoreEventSink passed to SetEventSink, so register the
 * sink before relying on events. GetFontListAsync returns nothing itself; its counterpart on the
 * sink is OnGotFontList. Track lists arrive as JSON strings, and the same kind of strings reach
 * the sink's OnTrackInfoUpdated.
 */
using System;
using System.Windows.Browser;
using TalvoMex.I264Player.Silverlight.InteropContracts.Structures;
using TalvoMex.I264Player.Silverlight.InteropContracts.Silverlight;

namespace TalvoMex.I264Player.Silverlight.InteropContracts.Host
{
    public interface IPlayerCore
    {
        void SetVideoAreaMargin(int left, int top, int right, int bottom);
        void SetEventSink(IPlayerCoreEventSink sink);
        void TogglePlayPause();
        void Pause();
        double Position { get; set; }
        double TotalDuration { get; }
        PlayerState State { get; }
        double Volume { get; set; }
        bool IsMuted { get; set; }
        void ToggleMute();
        double GetBufferProgress();
        int GetDownloadSpeed();
        bool IsDownloadCompleted { get; }
        string GetJsonSerializedAudioTrackInfoList();
        string GetJsonSerializedSubtitleTrackInfoList();
        int CurrentAudioTrackId { get; set; }
        int CurrentSubtitleTrackId { get; set; }
        ISubtitleSettings SubtitleSettings { get; }

        void GetFontListAsync();

        void PlayUrl(string url);
        void PlayUrl(string url, double startPosition);

        IObservable<string> GetDisplayNameForUrlAsync(string url);

        void Stop();
        void RestartProcess();
        void TakeScreenshot(string outputFileName);

        bool ForceHideVideoArea { get; set; }

        RotateFlipMode RotateFlipMode { get; set; }

        TalvoMex.I264Player.Silverlight.InteropContracts.Structures.Size VideoSize { get; }

        IObservable<object> ClosingObservable { get; }
        bool IsInTrialMode { get; }

        double AspectRatio { get; set; }
        int Brightness { get; set; }
        int Contrast { get; set; }
        int Gamma { get; set; }
        int Saturation { get; set; }

        /// <summary>
        /// The advanced settings come back as a scripting-bridge ScriptObject, not as a typed
        /// interface.
        /// </summary>
        ScriptObject AdvancedSettings { get; }
    }
}
