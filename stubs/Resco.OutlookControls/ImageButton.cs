// Stand-in for Resco's ImageButton: a button drawn as its image (the pressed image while held
// down, the disabled image when disabled) with its text placed by TextAlignment or TextLocation.
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Resco.Controls.OutlookControls
{
    public enum Alignment
    {
        Middle,
        TopCenter,
        MiddleLeft,
        MiddleCenter,
        BottomCenter
    }

    public class ImageMargin
    {
        public ImageMargin(int left, int top, int right, int bottom)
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

    public class ImageButton : Control, ISupportInitialize
    {
        private bool _pressed;

        public ImageButton()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint | ControlStyles.SupportsTransparentBackColor, true);
            TextLocation = new Point(-1, -1);
        }

        public bool AutoTransparent { get; set; }

        public Color BorderColor { get; set; }

        public RescoBorderStyle BorderStyle { get; set; }

        public Color FocusedBorderColor { get; set; }

        public Color PressedBackColor { get; set; }

        public Color PressedBorderColor { get; set; }

        public Color PressedForeColor { get; set; }

        public Image ImageDefault { get; set; }

        public Image ImagePressed { get; set; }

        public Image ImageDisabled { get; set; }

        public Image ImageVgaDefault { get; set; }

        public Image ImageVgaPressed { get; set; }

        public Image ImageVgaDisabled { get; set; }

        public int ImageIndexDefault { get; set; }

        public int ImageIndexPressed { get; set; }

        public ImageMargin ImageMargin { get; set; }

        public Alignment TextAlignment { get; set; }

        /// <summary>Where the text starts; a negative coordinate leaves that axis to TextAlignment.</summary>
        public Point TextLocation { get; set; }

        public void BeginInit()
        {
        }

        public void EndInit()
        {
        }

        protected override void OnEnabledChanged(System.EventArgs e)
        {
            base.OnEnabledChanged(e);
            Invalidate();
        }

        protected override void OnTextChanged(System.EventArgs e)
        {
            base.OnTextChanged(e);
            Invalidate();
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            _pressed = true;
            Invalidate();
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            _pressed = false;
            Invalidate();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            var vga = e.Graphics.DpiX >= 192;
            Image image;
            if (!Enabled)
                image = (vga ? ImageVgaDisabled : ImageDisabled) ?? (vga ? ImageVgaDefault : ImageDefault);
            else if (_pressed)
                image = (vga ? ImageVgaPressed : ImagePressed) ?? (vga ? ImageVgaDefault : ImageDefault);
            else
                image = vga ? ImageVgaDefault : ImageDefault;
            image = image ?? ImageDefault;

            var margin = ImageMargin ?? new ImageMargin(0, 0, 0, 0);
            var imageArea = new Rectangle(margin.Left, margin.Top, Width - margin.Left - margin.Right, Height - margin.Top - margin.Bottom);
            if (_pressed && PressedBackColor.A != 0)
            {
                using (var brush = new SolidBrush(PressedBackColor))
                    e.Graphics.FillRectangle(brush, ClientRectangle);
            }
            if (image != null)
                e.Graphics.DrawImage(image, imageArea.X + (imageArea.Width - image.Width) / 2, imageArea.Y + (imageArea.Height - image.Height) / 2, image.Width, image.Height);

            var border = _pressed ? PressedBorderColor : Focused ? FocusedBorderColor : BorderColor;
            if (BorderStyle == RescoBorderStyle.FixedSingle && border.A == 0)
                border = ForeColor;
            if (border.A != 0)
            {
                using (var pen = new Pen(border))
                    e.Graphics.DrawRectangle(pen, 0, 0, Width - 1, Height - 1);
            }

            if (string.IsNullOrEmpty(Text))
                return;
            var color = !Enabled ? SystemColors.GrayText : _pressed && PressedForeColor.A != 0 ? PressedForeColor : ForeColor;
            var size = TextRenderer.MeasureText(Text, Font);
            int x, y;
            switch (TextAlignment)
            {
                case Alignment.TopCenter:
                    x = (Width - size.Width) / 2;
                    y = 0;
                    break;
                case Alignment.BottomCenter:
                    x = (Width - size.Width) / 2;
                    y = Height - size.Height - margin.Bottom;
                    break;
                case Alignment.MiddleLeft:
                    x = 0;
                    y = (Height - size.Height) / 2;
                    break;
                default:
                    x = (Width - size.Width) / 2;
                    y = (Height - size.Height) / 2;
                    break;
            }
            if (TextLocation.X >= 0)
                x = TextLocation.X;
            if (TextLocation.Y >= 0)
                y = TextLocation.Y;
            TextRenderer.DrawText(e.Graphics, Text, Font, new Point(x, y), color);
        }
    }
}
