/*
 * Declares the window operations the host offers to the Silverlight side. These cover starting a
 * move or resize, closing, minimizing, toggling maximized and top-most state, full-screen mode,
 * adding and removing regions, resize-handle options, cursor visibility, window size and mouse
 * queries. The IsMaximized and IsTopMost getters let callers read the state that the toggles flip.
 */
using TalvoMex.I264Player.Silverlight.InteropContracts.Structures;

namespace TalvoMex.I264Player.Silverlight.InteropContracts.Host
{
    public interface IApplicationWindow
    {
        void StartMove();

        void StartResize(ResizePosition position);

        void Close();

        void ToggleMaximized();

        void Minimize();

        void ToggleTopMost();

        bool IsMaximized { get; }

        bool IsTopMost { get; }

        void SetFullScreenMode(bool enabled);

        void AddRegion(double x, double y, double width, double height);

        void RemoveRegion(double x, double y, double width, double height);

        bool ShowResizeHandle { get; set; }

        int ResizeHandleRegionSize { get; set; }

        void SetCursorVisible(bool isVisible);

        void SetWindowSize(int width, int height);

        bool IsMouseCursorInRectangle(int left, int top, int width, int height);

        Point GetGlobalMousePosition();

    }
}
