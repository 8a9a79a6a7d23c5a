// Stand-in for Resco's VScrollBar: the WinForms vertical scroll bar, which does the scrolling; the
// skin parts (button, track and thumb images and colours) are kept but the bar draws itself.
using System.ComponentModel;
using System.Drawing;

namespace Resco.Controls.ScrollBar
{
    public enum ScrollBarBorderStyle
    {
        None,
        Solid
    }

    public class MarginPadding
    {
        public MarginPadding(int left, int top, int right, int bottom)
        {
            Left = left;
            Top = top;
            Right = right;
            Bottom = bottom;
        }

        public int Left { get; set; }

        public int Top { get; set; }

        public int Right { get; set; }

        public int Bottom { get; set; }
    }

    public class ScrollBarButton : Component
    {
        public Color ArrowColor { get; set; }

        public Color BorderColor { get; set; }

        public ScrollBarBorderStyle BorderStyle { get; set; }

        public Color Color { get; set; }

        public Image Image { get; set; }
    }

    public class ScrollBarTrack : Component
    {
        public ScrollBarBorderStyle BorderStyle { get; set; }

        public Image Image { get; set; }
    }

    public class ScrollBarThumb : Component
    {
        public enum ScrollBarThumbGripStyle
        {
            None,
            Lines
        }

        public ScrollBarBorderStyle BorderStyle { get; set; }

        public Color Color { get; set; }

        public ScrollBarThumbGripStyle GripStyle { get; set; }

        public Image Image { get; set; }
    }

    public class VScrollBar : System.Windows.Forms.VScrollBar
    {
        public ScrollBarButton UpButton { get; set; }

        public ScrollBarButton UpButtonDisabled { get; set; }

        public ScrollBarButton UpButtonHighlight { get; set; }

        public int UpButtonHeight { get; set; }

        public ScrollBarButton DownButton { get; set; }

        public ScrollBarButton DownButtonDisabled { get; set; }

        public ScrollBarButton DownButtonHighlight { get; set; }

        public int DownButtonHeight { get; set; }

        public ScrollBarTrack HighTrack { get; set; }

        public ScrollBarTrack HighTrackDisabled { get; set; }

        public ScrollBarTrack HighTrackHighlight { get; set; }

        public ScrollBarTrack LowTrack { get; set; }

        public ScrollBarTrack LowTrackDisabled { get; set; }

        public ScrollBarTrack LowTrackHighlight { get; set; }

        public ScrollBarThumb Thumb { get; set; }

        public ScrollBarThumb ThumbDisabled { get; set; }

        public ScrollBarThumb ThumbHighlight { get; set; }

        public MarginPadding ThumbMargins { get; set; }

        public int MaximumThumbHeight { get; set; }

        public int MinimumThumbHeight { get; set; }

        public int ExtensionWidth { get; set; }
    }
}
