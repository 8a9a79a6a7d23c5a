// Stand-in for Resco's ToolbarControl and ToolbarItem: a row of items, each drawn with its image
// (the pressed image while selected) and text; a tap on an item that reacts to taps selects it
// and raises ItemEntered.
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using System.Xml;

namespace Resco.Controls.CommonControls
{
    public enum Alignment
    {
        Middle,
        MiddleLeft,
        MiddleCenter,
        MiddleRight,
        BottomRight
    }

    public enum ToolbarItemSizeType
    {
        Normal,
        Custom,
        ByCustomSize,
        PixelFixed,
        ByImageWithoutLabel,
        ByImageWithoutSeparator
    }

    public enum ToolbarItemBehaviorType
    {
        Normal,
        None,
        Label,
        Static,
        Button,
        ButtonClick,
        OnClick,
        HighlightOnClick,
        CheckOnClick,
        ToggleButton,
        HyperLink
    }

    public class ToolbarItem : Component
    {
        private bool _enabled = true;

        public event EventHandler Changed;

        public string Name { get; set; }

        public string Text { get; set; }

        public Font Font { get; set; }

        public Color ForeColor { get; set; }

        public Color BackColor { get; set; }

        public Color FocusedColor { get; set; }

        public bool AutoTransparent { get; set; }

        public Size CustomSize { get; set; }

        public ToolbarItemSizeType ItemSizeType { get; set; }

        public ToolbarItemBehaviorType ToolbarItemBehavior { get; set; }

        public Alignment ImageAlignment { get; set; }

        public Alignment TextAlignment { get; set; }

        public Image ImageDefault { get; set; }

        public Image ImagePressed { get; set; }

        public Image ImageDefaultVGA { get; set; }

        public Image ImagePressedVGA { get; set; }

        public bool Enabled
        {
            get { return _enabled; }
            set
            {
                _enabled = value;
                var handler = Changed;
                if (handler != null)
                    handler(this, EventArgs.Empty);
            }
        }

        internal bool ReactsToTap
        {
            get
            {
                return _enabled && ToolbarItemBehavior != ToolbarItemBehaviorType.None
                       && ToolbarItemBehavior != ToolbarItemBehaviorType.Label
                       && ToolbarItemBehavior != ToolbarItemBehaviorType.Static;
            }
        }

        internal Image GetImage(bool vga, bool pressed)
        {
            var image = vga ? (pressed ? ImagePressedVGA : ImageDefaultVGA) : (pressed ? ImagePressed : ImageDefault);
            return image ?? (pressed ? ImageDefault ?? ImageDefaultVGA : ImageDefaultVGA);
        }
    }

    public class ToolbarControl : Control
    {
        private readonly Collection<ToolbarItem> _items;
        private int _selectedIndex = -1;

        public ToolbarControl()
        {
            _items = new ItemCollection(this);
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint | ControlStyles.SupportsTransparentBackColor, true);
        }

        public event EventHandler ItemEntered;

        public Collection<ToolbarItem> Items
        {
            get { return _items; }
        }

        public Image BackgroundImageVGA { get; set; }

        public Alignment ItemsAlignment { get; set; }

        public int MarginAtBegin { get; set; }

        public bool EnableTouchScrolling { get; set; }

        public bool SelectBeforeScrolling { get; set; }

        public int SelectedIndex
        {
            get { return _selectedIndex; }
            set
            {
                _selectedIndex = value < -1 || value >= _items.Count ? -1 : value;
                Invalidate();
            }
        }

        /// <summary>Reads the items from an XML layout: ToolbarItem elements with Name, Text and Width attributes.</summary>
        public void LoadXml(string path)
        {
            var document = new XmlDocument();
            using (var stream = File.OpenRead(path))
                document.Load(stream);
            _items.Clear();
            foreach (XmlElement element in document.GetElementsByTagName("ToolbarItem"))
            {
                var item = new ToolbarItem { Name = element.GetAttribute("Name"), Text = element.GetAttribute("Text") };
                int width;
                if (int.TryParse(element.GetAttribute("Width"), out width))
                {
                    item.ItemSizeType = ToolbarItemSizeType.ByCustomSize;
                    item.CustomSize = new Size(width, Height);
                }
                _items.Add(item);
            }
        }

        private bool IsVga
        {
            get { return DeviceDpi >= 192; }
        }

        private int DeviceDpi
        {
            get
            {
                using (var graphics = CreateGraphics())
                    return (int)graphics.DpiX;
            }
        }

        private Rectangle[] LayoutItems()
        {
            var bounds = new Rectangle[_items.Count];
            var vga = IsCreated() && IsVga;
            var total = 0;
            for (var i = 0; i < _items.Count; i++)
            {
                var item = _items[i];
                Size size;
                var image = item.GetImage(vga, false);
                switch (item.ItemSizeType)
                {
                    case ToolbarItemSizeType.Custom:
                    case ToolbarItemSizeType.ByCustomSize:
                    case ToolbarItemSizeType.PixelFixed:
                        size = item.CustomSize;
                        break;
                    default:
                        size = image != null ? image.Size : new Size(Height, Height);
                        if (!string.IsNullOrEmpty(item.Text) && item.ItemSizeType == ToolbarItemSizeType.Normal)
                            size.Width = Math.Max(size.Width, TextRenderer.MeasureText(item.Text, item.Font ?? Font).Width + 8);
                        break;
                }
                if (size.Height <= 0 || size.Height > Height)
                    size.Height = Height;
                bounds[i] = new Rectangle(total, (Height - size.Height) / 2, size.Width, size.Height);
                total += size.Width;
            }

            int start;
            switch (ItemsAlignment)
            {
                case Alignment.MiddleLeft:
                    start = MarginAtBegin;
                    break;
                case Alignment.MiddleRight:
                    start = Width - total;
                    break;
                default:
                    start = (Width - total) / 2;
                    break;
            }
            for (var i = 0; i < bounds.Length; i++)
                bounds[i].Offset(start, 0);
            return bounds;
        }

        private bool IsCreated()
        {
            return IsHandleCreated;
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            var vga = IsVga;
            var background = vga && BackgroundImageVGA != null ? BackgroundImageVGA : BackgroundImage;
            if (background != null)
                e.Graphics.DrawImage(background, ClientRectangle);

            var bounds = LayoutItems();
            for (var i = 0; i < _items.Count; i++)
            {
                var item = _items[i];
                var selected = i == _selectedIndex;
                var image = item.GetImage(vga, selected);
                if (image != null)
                    e.Graphics.DrawImage(image, bounds[i].X + (bounds[i].Width - image.Width) / 2, bounds[i].Y + (bounds[i].Height - image.Height) / 2, image.Width, image.Height);
                if (item.ReactsToTap)
                {
                    using (var pen = new Pen(selected ? SystemColors.Highlight : SystemColors.ControlDark))
                        e.Graphics.DrawRectangle(pen, bounds[i].X, bounds[i].Y, bounds[i].Width - 1, bounds[i].Height - 1);
                }
                if (!string.IsNullOrEmpty(item.Text))
                {
                    var color = item.ForeColor.A == 0 ? ForeColor : item.ForeColor;
                    if (!item.Enabled)
                        color = SystemColors.GrayText;
                    var flags = TextFormatFlags.EndEllipsis;
                    flags |= item.TextAlignment == Alignment.BottomRight ? TextFormatFlags.Bottom : TextFormatFlags.VerticalCenter;
                    flags |= item.TextAlignment == Alignment.MiddleLeft ? TextFormatFlags.Left
                           : item.TextAlignment == Alignment.MiddleRight || item.TextAlignment == Alignment.BottomRight ? TextFormatFlags.Right : TextFormatFlags.HorizontalCenter;
                    TextRenderer.DrawText(e.Graphics, item.Text, item.Font ?? Font, bounds[i], color, flags);
                }
            }
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            var bounds = LayoutItems();
            for (var i = 0; i < bounds.Length; i++)
            {
                if (!bounds[i].Contains(e.Location) || !_items[i].ReactsToTap)
                    continue;
                SelectedIndex = i;
                var handler = ItemEntered;
                if (handler != null)
                    handler(this, EventArgs.Empty);
                return;
            }
        }

        private sealed class ItemCollection : Collection<ToolbarItem>
        {
            private readonly ToolbarControl _owner;

            public ItemCollection(ToolbarControl owner)
            {
                _owner = owner;
            }

            protected override void InsertItem(int index, ToolbarItem item)
            {
                base.InsertItem(index, item);
                item.Changed += (s, e) => _owner.Invalidate();
                _owner.Invalidate();
            }

            protected override void ClearItems()
            {
                base.ClearItems();
                _owner._selectedIndex = -1;
                _owner.Invalidate();
            }
        }
    }

    public class TouchCheckBox : CheckBox
    {
    }
}
