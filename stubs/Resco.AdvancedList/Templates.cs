// Stand-in for Resco's AdvancedList row templates and cells: a template is a row height and a
// set of cells placed in the row; a cell shows a value of the row (by column name or index, or
// a constant) as text, as an image from an image list, or as a button.
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Resco.Controls.AdvancedList
{
    public enum Alignment
    {
        TopLeft,
        TopCenter,
        TopRight,
        MiddleLeft,
        MiddleCenter,
        MiddleRight,
        BottomLeft,
        BottomCenter,
        BottomRight
    }

    public enum SelectionMode
    {
        None,
        FullRowSelect
    }

    /// <summary>Where a cell takes its value from.</summary>
    public class CellSource
    {
        public CellSource()
        {
            ColumnIndex = -1;
        }

        public int ColumnIndex { get; set; }

        public string ColumnName { get; set; }

        public string ConstantData { get; set; }
    }

    public class Cell : Component
    {
        private readonly CellSource _cellSource = new CellSource();

        public Cell()
        {
            Size = new Size(-1, 16);
        }

        public string Name { get; set; }

        public string DesignName { get; set; }

        public Point Location { get; set; }

        /// <summary>The cell's size; a width of -1 reaches to the end of the row.</summary>
        public Size Size { get; set; }

        public CellSource CellSource
        {
            get { return _cellSource; }
        }

        public bool Selectable { get; set; }

        public Color BorderColor { get; set; }

        internal Rectangle GetBounds(Rectangle row)
        {
            var width = Size.Width < 0 ? row.Width - Location.X : Size.Width;
            var height = Size.Height < 0 ? row.Height - Location.Y : Size.Height;
            return new Rectangle(row.X + Location.X, row.Y + Location.Y, width, height);
        }

        internal object GetValue(Row row)
        {
            if (_cellSource.ConstantData != null)
                return _cellSource.ConstantData;
            if (row == null)
                return null;
            if (!string.IsNullOrEmpty(_cellSource.ColumnName))
                return row[_cellSource.ColumnName];
            return _cellSource.ColumnIndex >= 0 ? row[_cellSource.ColumnIndex] : null;
        }

        internal virtual void Draw(Graphics graphics, Rectangle bounds, object value, bool selected, bool pressed)
        {
        }

        protected static TextFormatFlags GetFlags(Alignment alignment)
        {
            var flags = TextFormatFlags.EndEllipsis | TextFormatFlags.SingleLine;
            switch (alignment)
            {
                case Alignment.TopLeft:
                case Alignment.MiddleLeft:
                case Alignment.BottomLeft:
                    flags |= TextFormatFlags.Left;
                    break;
                case Alignment.TopRight:
                case Alignment.MiddleRight:
                case Alignment.BottomRight:
                    flags |= TextFormatFlags.Right;
                    break;
                default:
                    flags |= TextFormatFlags.HorizontalCenter;
                    break;
            }
            switch (alignment)
            {
                case Alignment.TopLeft:
                case Alignment.TopCenter:
                case Alignment.TopRight:
                    flags |= TextFormatFlags.Top;
                    break;
                case Alignment.BottomLeft:
                case Alignment.BottomCenter:
                case Alignment.BottomRight:
                    flags |= TextFormatFlags.Bottom;
                    break;
                default:
                    flags |= TextFormatFlags.VerticalCenter;
                    break;
            }
            return flags;
        }
    }

    public class TextCell : Cell
    {
        public TextCell()
        {
            Alignment = Alignment.MiddleLeft;
            ForeColor = Color.Black;
        }

        public Alignment Alignment { get; set; }

        public string FormatString { get; set; }

        public Font TextFont { get; set; }

        public Color ForeColor { get; set; }

        public Color BackColor { get; set; }

        public Color SelectedBackColor { get; set; }

        public Color SelectedForeColor { get; set; }

        internal override void Draw(Graphics graphics, Rectangle bounds, object value, bool selected, bool pressed)
        {
            var back = selected && SelectedBackColor.A != 0 ? SelectedBackColor : BackColor;
            if (back.A != 0)
            {
                using (var brush = new SolidBrush(back))
                    graphics.FillRectangle(brush, bounds);
            }
            if (value == null)
                return;
            var text = string.IsNullOrEmpty(FormatString) ? Convert.ToString(value) : string.Format(FormatString, value);
            var fore = selected && SelectedForeColor.A != 0 ? SelectedForeColor : ForeColor;
            TextRenderer.DrawText(graphics, text, TextFont ?? Control.DefaultFont, bounds, fore.A != 0 ? fore : Color.Black, GetFlags(Alignment));
        }
    }

    public class ImageCell : Cell
    {
        public ImageCell()
        {
            ImageIndex = -1;
            ImageListIndex = -1;
        }

        public ImageListEx ImageList { get; set; }

        public int ImageIndex { get; set; }

        public int ImageListIndex { get; set; }

        internal override void Draw(Graphics graphics, Rectangle bounds, object value, bool selected, bool pressed)
        {
            if (ImageList == null)
                return;
            int index;
            if (value == null || !int.TryParse(Convert.ToString(value), out index))
                index = ImageIndex;
            var image = ImageList.GetImage(index);
            if (image != null)
                graphics.DrawImage(image, bounds.X + (bounds.Width - image.Width) / 2, bounds.Y + (bounds.Height - image.Height) / 2, image.Width, image.Height);
        }
    }

    public class ButtonCell : Cell
    {
        public ButtonCell()
        {
            TextAlignment = Alignment.MiddleCenter;
        }

        public string Text { get; set; }

        public Font TextFont { get; set; }

        public Alignment TextAlignment { get; set; }

        public Image ImageDefault { get; set; }

        public Image ImageDefaultVGA { get; set; }

        public Image ImagePressed { get; set; }

        public Image ImagePressedVGA { get; set; }

        public Point ImagePosition { get; set; }

        public Color PressedBackColor { get; set; }

        public Color PressedBorderColor { get; set; }

        public Color PressedForeColor { get; set; }

        internal override void Draw(Graphics graphics, Rectangle bounds, object value, bool selected, bool pressed)
        {
            var vga = graphics.DpiX >= 192;
            var image = pressed ? (vga ? ImagePressedVGA : ImagePressed) ?? ImageDefault : (vga ? ImageDefaultVGA : ImageDefault) ?? ImageDefault;
            if (pressed && PressedBackColor.A != 0)
            {
                using (var brush = new SolidBrush(PressedBackColor))
                    graphics.FillRectangle(brush, bounds);
            }
            if (image != null)
                graphics.DrawImage(image, bounds.X + ImagePosition.X, bounds.Y + ImagePosition.Y, image.Width, image.Height);
            var text = Text ?? (value == null ? null : Convert.ToString(value));
            if (string.IsNullOrEmpty(text))
                return;
            graphics.DrawRectangle(SystemPens.ControlDark, bounds.X, bounds.Y, bounds.Width - 1, bounds.Height - 1);
            TextRenderer.DrawText(graphics, text, TextFont ?? Control.DefaultFont, bounds, pressed && PressedForeColor.A != 0 ? PressedForeColor : Color.Black, GetFlags(TextAlignment));
        }
    }

    public class CellCollection : Collection<Cell>
    {
    }

    public class RowTemplate : Component
    {
        private readonly CellCollection _cellTemplates = new CellCollection();

        public RowTemplate()
        {
            Height = 16;
        }

        public string Name { get; set; }

        public int Height { get; set; }

        public Color BackColor { get; set; }

        public CellCollection CellTemplates
        {
            get { return _cellTemplates; }
        }
    }

    public class TemplateCollection : Collection<RowTemplate>
    {
        /// <summary>The template with the given name, or null.</summary>
        public RowTemplate this[string name]
        {
            get
            {
                foreach (var template in this)
                    if (template.Name == name)
                        return template;
                return null;
            }
        }
    }
}
