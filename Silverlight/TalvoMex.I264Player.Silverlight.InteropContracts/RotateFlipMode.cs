/*
 * Orientation modes set through IPlayerCore.RotateFlipMode; Normal is the zero default.
 */
namespace TalvoMex.I264Player.Silverlight.InteropContracts
{
    public enum RotateFlipMode
    {
        Normal,
        RotateCounterClockwise90Flip,
        RotateClockwise90,
        RotateCounterClockwise90,
        RotateClockwise90Flip,
        Rotate180,
        FlipHorizontally,
        FlipVertically,
    }
}
