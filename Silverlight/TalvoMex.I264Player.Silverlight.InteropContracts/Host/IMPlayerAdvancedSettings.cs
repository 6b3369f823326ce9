/*
 * Advanced playback options exposed by the host: video output device, post-processing, blur or
 * sharpening strength, cache size and the LibAss switch.
 */
using System.Collections.Generic;

namespace TalvoMex.I264Player.Silverlight.InteropContracts.Host
{
    public interface IMPlayerAdvancedSettings
    {
        string VideoOutputDevice { get; set; }

        /// <summary>
        /// String pairs listing the choices for VideoOutputDevice.
        /// </summary>
        IEnumerable<KeyValuePair<string, string>> AvailableVideoOutputDevices { get; }

        bool EnablePostProcessing { get; set; }

        double BlurOrSharpeningStrength { get; set; }

        int CacheSize { get; set; }

        bool EnableLibAss { get; set; }
    }
}
