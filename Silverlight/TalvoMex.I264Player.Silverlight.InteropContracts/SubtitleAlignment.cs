/*
 * Auto is -1, apart from the fixed positions 0 to 2.
 */
namespace TalvoMex.I264Player.Silverlight.InteropContracts
{
    public enum SubtitleAlignment
    {
        Auto = -1,
        Top = 0,
        Center = 1,
        Bottom = 2,
    }
}
