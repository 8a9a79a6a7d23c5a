// Stand-in for Resco's ProgressBar: a bar filled to Value percent (a gradient fill when
// BarFillStyle asks for one), with "Value %" written on it when ShowText is set.
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace Resco.Controls.ProgressBar
{
    public enum ProgressBarBarFillStyle
    {
        Solid,
        Gradient
    }

    public enum FillDirection
    {
        Horizontal,
        Vertical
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

    public class GradientColor
    {
        public GradientColor(Color startColor, Color middleColor1, Color middleColor2, Color endColor, int startOffset, int endOffset, FillDirection fillDirection)
        {
            StartColor = startColor;
            MiddleColor1 = middleColor1;
            MiddleColor2 = middleColor2;
            EndColor = endColor;
            StartOffset = startOffset;
            EndOffset = endOffset;
            FillDirection = fillDirection;
        }

        public Color StartColor { get; private set; }

        public Color MiddleColor1 { get; private set; }

        public Color MiddleColor2 { get; private set; }

        public Color EndColor { get; private set; }

        public int StartOffset { get; private set; }

        public int EndOffset { get; private set; }

        public FillDirection FillDirection { get; private set; }
    }

    public class ProgressBar : Control
    {
        private int _value;

        public ProgressBar()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint | ControlStyles.SupportsTransparentBackColor, true);
        }

        public Color BackgroundColor { get; set; }

        public Color BarBorderColor { get; set; }

        public Color BarColor { get; set; }

        public ProgressBarBarFillStyle BarFillStyle { get; set; }

        public GradientColor BarGradientColor { get; set; }

        public Image BarImage { get; set; }

        public MarginPadding BarMargins { get; set; }

        public bool ShowText { get; set; }

        public int Value
        {
            get { return _value; }
            set
            {
                _value = Math.Max(0, Math.Min(100, value));
                Text = _value + " %";
                Invalidate();
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (BackgroundColor.A != 0)
            {
                using (var brush = new SolidBrush(BackgroundColor))
                    e.Graphics.FillRectangle(brush, ClientRectangle);
            }
            var margins = BarMargins ?? new MarginPadding(0, 0, 0, 0);
            var area = new Rectangle(margins.Left, margins.Top, Width - margins.Left - margins.Right, Height - margins.Top - margins.Bottom);
            var bar = new Rectangle(area.X, area.Y, area.Width * _value / 100, area.Height);
            if (bar.Width > 0 && bar.Height > 0)
            {
                Brush brush;
                if (BarFillStyle == ProgressBarBarFillStyle.Gradient && BarGradientColor != null)
                    brush = new LinearGradientBrush(area, BarGradientColor.StartColor, BarGradientColor.EndColor,
                                                    BarGradientColor.FillDirection == FillDirection.Vertical ? LinearGradientMode.Vertical : LinearGradientMode.Horizontal);
                else
                    brush = new SolidBrush(BarColor.A != 0 ? BarColor : SystemColors.Highlight);
                using (brush)
                    e.Graphics.FillRectangle(brush, bar);
            }
            using (var pen = new Pen(BarBorderColor.A != 0 ? BarBorderColor : SystemColors.ControlDark))
                e.Graphics.DrawRectangle(pen, area.X, area.Y, area.Width - 1, area.Height - 1);
            if (ShowText)
                TextRenderer.DrawText(e.Graphics, Text, Font, area, ForeColor, TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter);
        }
    }
}
