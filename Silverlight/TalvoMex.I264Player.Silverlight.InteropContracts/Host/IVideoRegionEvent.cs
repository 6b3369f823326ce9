/*
 * Streams mouse positions over the video region as observable Point values.
 */
using System;
using TalvoMex.I264Player.Silverlight.InteropContracts.Structures;

namespace TalvoMex.I264Player.Silverlight.InteropContracts.Host
{
    public interface IVideoRegionEvent
    {
        IObservable<Point> MouseMove();
    }
}
