/*
 * Subtitle appearance settings, with a metadata object that gives minimum and maximum values for
 * position, size, border thickness and shadow. ApplySettings and ResetToDefault act on the whole
 * set, not on single properties.
 */
namespace TalvoMex.I264Player.Silverlight.InteropContracts.Host
{
    public interface ISubtitleSettingsMetadata
    {
        int PositionMax { get; }
        int PositionMin { get; }
        double SizeMax { get; }
        double SizeMin { get; }
        int BorderThicknessMax { get; }
        int BorderThicknessMin { get; }
        int ShadowMin { get; }
        int ShadowMax { get; }
    }

    public interface ISubtitleSettings
    {
        int Position { get; set; }
        double Size { get; set; }
        int BorderThickness { get; set; }
        string Font { get; set; }
        SubtitleAlignment Alignment { get; set; }
        string Color { get; set; }
        string BorderColor { get; set; }
        int Shadow { get; set; }
        string ShadowColor { get; set; }
        /// <summary>
        /// Check values against these Min and Max bounds before assigning them.
        /// </summary>
        ISubtitleSettingsMetadata MetaData { get; }

        void ApplySettings();
        void ResetToDefault();
    }
}
