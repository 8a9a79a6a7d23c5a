// Stand-in for Resco's AdvancedList: a scrolling list whose rows (given one by one, or made from
// the items of a data source) are drawn through row templates, with a header row on top. A tap
// on a row selects it and raises RowEntered; a tap on a button cell raises ButtonClick.
using System;
using System.Collections;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Windows.Forms;
using System.Xml;

namespace Resco.Controls.AdvancedList
{
    public class AdvancedList : Control
    {
        private readonly TemplateCollection _templates = new TemplateCollection();
        private readonly RowCollection _dataRows;
        private object _dataSource;
        private Row _selectedRow;
        private HeaderRow _headerRow;
        private ScrollBar.VScrollBar _scrollBar;
        private int _scrollOffset;

        public AdvancedList()
        {
            _dataRows = new RowCollection(this);
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint | ControlStyles.Selectable | ControlStyles.SupportsTransparentBackColor, true);
            ScrollbarWidth = 16;
            ScrollbarSmallChange = 16;
        }

        public event RowEventHandler RowSelect;

        public event RowEnteredEventHandler RowEntered;

        public event ButtonEventHandler ButtonClick;

        public TemplateCollection Templates
        {
            get { return _templates; }
        }

        public RowCollection DataRows
        {
            get { return _dataRows; }
        }

        public HeaderRow HeaderRow
        {
            get { return _headerRow; }
            set
            {
                _headerRow = value;
                Invalidate();
            }
        }

        public bool ShowHeader { get; set; }

        public int TemplateIndex { get; set; }

        public int SelectedTemplateIndex { get; set; }

        public SelectionMode SelectionMode { get; set; }

        public bool AutoSelectRow { get; set; }

        public bool GridLines { get; set; }

        public Color GridColor { get; set; }

        public bool EnableHTCNavSensor { get; set; }

        /// <summary>
        /// TouchScrolling is stored but nothing here reads it. No drag scrolls the list: only the
        /// mouse wheel and an attached ScrollBar move it, whereas Resco's list scrolls as the
        /// finger drags when this is set.
        /// </summary>
        public bool TouchScrolling { get; set; }

        public bool ScrollbarOverlap { get; set; }

        public int ScrollbarSmallChange { get; set; }

        public int ScrollbarWidth { get; set; }

        public ScrollBar.VScrollBar ScrollBar
        {
            get { return _scrollBar; }
            set
            {
                if (_scrollBar != null)
                    _scrollBar.ValueChanged -= OnScrollBarValueChanged;
                _scrollBar = value;
                if (_scrollBar != null)
                    _scrollBar.ValueChanged += OnScrollBarValueChanged;
                RowsChanged();
            }
        }

        /// <summary>A list of items: one row each, drawn with the current templates; cells read the items' properties by column name or position.</summary>
        public object DataSource
        {
            get { return _dataSource; }
            set
            {
                _dataSource = value;
                _selectedRow = null;
                _dataRows.Clear();
                var items = value as IList;
                if (items != null)
                {
                    for (var i = 0; i < items.Count; i++)
                        _dataRows.Add(new Row(items, i));
                }
            }
        }

        public Row SelectedRow
        {
            get { return _selectedRow; }
            set
            {
                if (ReferenceEquals(_selectedRow, value))
                    return;
                _selectedRow = value;
                Invalidate();
                var handler = RowSelect;
                if (handler != null && value != null)
                    handler(this, new RowEventArgs(value, _dataRows.IndexOf(value)));
            }
        }

        /// <summary>
        /// Replaces the row templates with those of an XML layout: RowTemplate elements (Name,
        /// Height, BackColor) holding TextCell, ImageCell and ButtonCell elements (Name, X, Y, Width,
        /// Height, ColumnName, ColumnIndex, ConstantData, FormatString, Text, FontSize, Bold,
        /// ForeColor, BackColor, Alignment, ImageIndex).
        /// </summary>
        public void LoadXml(string path)
        {
            var document = new XmlDocument();
            using (var stream = File.OpenRead(path))
                document.Load(stream);
            var templates = new TemplateCollection();
            foreach (XmlElement element in document.GetElementsByTagName("RowTemplate"))
            {
                var template = new RowTemplate
                {
                    Name = element.GetAttribute("Name"),
                    Height = GetInt(element, "Height", 16),
                    BackColor = GetColor(element, "BackColor")
                };
                foreach (XmlNode node in element.ChildNodes)
                {
                    var cellElement = node as XmlElement;
                    if (cellElement != null)
                        template.CellTemplates.Add(ReadCell(cellElement));
                }
                templates.Add(template);
            }
            _templates.Clear();
            foreach (var template in templates)
                _templates.Add(template);
            RowsChanged();
        }

        private static Cell ReadCell(XmlElement element)
        {
            Cell cell;
            var font = new Font("Tahoma", GetInt(element, "FontSize", 8), element.GetAttribute("Bold") == "true" ? FontStyle.Bold : FontStyle.Regular);
            switch (element.Name)
            {
                case "ImageCell":
                    cell = new ImageCell { ImageIndex = GetInt(element, "ImageIndex", -1) };
                    break;
                case "ButtonCell":
                    cell = new ButtonCell { Text = element.HasAttribute("Text") ? element.GetAttribute("Text") : null, TextFont = font };
                    break;
                default:
                    var textCell = new TextCell { TextFont = font, FormatString = element.HasAttribute("FormatString") ? element.GetAttribute("FormatString") : null };
                    if (element.HasAttribute("ForeColor"))
                        textCell.ForeColor = GetColor(element, "ForeColor");
                    textCell.BackColor = GetColor(element, "BackColor");
                    if (element.HasAttribute("Alignment"))
                        textCell.Alignment = (Alignment)Enum.Parse(typeof(Alignment), element.GetAttribute("Alignment"));
                    cell = textCell;
                    break;
            }
            cell.Name = element.GetAttribute("Name");
            cell.Location = new Point(GetInt(element, "X", 0), GetInt(element, "Y", 0));
            cell.Size = new Size(GetInt(element, "Width", -1), GetInt(element, "Height", -1));
            if (element.HasAttribute("ColumnName"))
                cell.CellSource.ColumnName = element.GetAttribute("ColumnName");
            cell.CellSource.ColumnIndex = GetInt(element, "ColumnIndex", -1);
            if (element.HasAttribute("ConstantData"))
                cell.CellSource.ConstantData = element.GetAttribute("ConstantData");
            return cell;
        }

        private static int GetInt(XmlElement element, string name, int fallback)
        {
            int value;
            return int.TryParse(element.GetAttribute(name), NumberStyles.Integer, CultureInfo.InvariantCulture, out value) ? value : fallback;
        }

        private static Color GetColor(XmlElement element, string name)
        {
            var text = element.GetAttribute(name);
            return string.IsNullOrEmpty(text) ? Color.Empty : ColorTranslator.FromHtml(text);
        }

        internal void RowsChanged()
        {
            if (!_dataRows.Contains(_selectedRow))
                _selectedRow = null;
            UpdateScrollBar();
            Invalidate();
        }

        private RowTemplate GetTemplate(Row row, bool selected)
        {
            var index = selected ? row.SelectedTemplateIndex : row.TemplateIndex;
            if (index < 0)
                index = selected ? SelectedTemplateIndex : TemplateIndex;
            return index >= 0 && index < _templates.Count ? _templates[index] : null;
        }

        private int HeaderHeight
        {
            get
            {
                if (!ShowHeader || _headerRow == null)
                    return 0;
                var template = GetTemplate(_headerRow, false);
                return template == null ? 0 : template.Height;
            }
        }

        private int RowHeight(Row row)
        {
            var template = GetTemplate(row, ReferenceEquals(row, _selectedRow));
            return template == null ? 0 : template.Height;
        }

        private int ContentHeight
        {
            get
            {
                var height = 0;
                foreach (var row in _dataRows)
                    height += RowHeight(row);
                return height;
            }
        }

        private bool ScrollBarShown
        {
            get { return _scrollBar != null && ContentHeight > Height - HeaderHeight; }
        }

        private int RowWidth
        {
            get { return ScrollBarShown && !ScrollbarOverlap ? Width - ScrollbarWidth : Width; }
        }

        private void UpdateScrollBar()
        {
            var visible = Math.Max(1, Height - HeaderHeight);
            var maximum = Math.Max(0, ContentHeight - visible);
            _scrollOffset = Math.Max(0, Math.Min(_scrollOffset, maximum));
            if (_scrollBar == null)
                return;
            _scrollBar.Visible = ScrollBarShown;
            _scrollBar.Bounds = new Rectangle(Width - ScrollbarWidth, HeaderHeight, ScrollbarWidth, visible);
            _scrollBar.Minimum = 0;
            _scrollBar.SmallChange = Math.Max(1, ScrollbarSmallChange);
            _scrollBar.LargeChange = visible;
            _scrollBar.Maximum = maximum + visible - 1;
            _scrollBar.Value = _scrollOffset;
        }

        private void OnScrollBarValueChanged(object sender, EventArgs e)
        {
            _scrollOffset = _scrollBar.Value;
            Invalidate();
        }

        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            UpdateScrollBar();
        }

        protected override void OnMouseWheel(MouseEventArgs e)
        {
            base.OnMouseWheel(e);
            _scrollOffset -= Math.Sign(e.Delta) * Math.Max(1, ScrollbarSmallChange);
            UpdateScrollBar();
            Invalidate();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            var graphics = e.Graphics;
            var width = RowWidth;
            var y = HeaderHeight - _scrollOffset;
            for (var i = 0; i < _dataRows.Count; i++)
            {
                var row = _dataRows[i];
                var selected = ReferenceEquals(row, _selectedRow);
                var template = GetTemplate(row, selected);
                if (template == null)
                    continue;
                var bounds = new Rectangle(0, y, width, template.Height);
                if (bounds.Bottom > HeaderHeight && bounds.Top < Height)
                {
                    graphics.SetClip(new Rectangle(0, HeaderHeight, width, Height - HeaderHeight));
                    DrawRow(graphics, template, row, bounds, selected);
                    if (GridLines)
                    {
                        using (var pen = new Pen(GridColor.A != 0 ? GridColor : SystemColors.ControlDark))
                            graphics.DrawLine(pen, 0, bounds.Bottom - 1, width, bounds.Bottom - 1);
                    }
                    graphics.ResetClip();
                }
                y += template.Height;
            }
            if (HeaderHeight > 0)
                DrawRow(graphics, GetTemplate(_headerRow, false), _headerRow, new Rectangle(0, 0, Width, HeaderHeight), false);
        }

        private static void DrawRow(Graphics graphics, RowTemplate template, Row row, Rectangle bounds, bool selected)
        {
            var back = template.BackColor.A != 0 ? template.BackColor : selected ? SystemColors.Highlight : Color.Empty;
            if (back.A != 0)
            {
                using (var brush = new SolidBrush(back))
                    graphics.FillRectangle(brush, bounds);
            }
            foreach (var cell in template.CellTemplates)
                cell.Draw(graphics, cell.GetBounds(bounds), cell.GetValue(row), selected, false);
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            Focus();
            if (e.Y < HeaderHeight)
            {
                var headerTemplate = GetTemplate(_headerRow, false);
                var button = HitButton(headerTemplate, new Rectangle(0, 0, Width, HeaderHeight), e.Location);
                if (button != null)
                    OnButtonClick(new CellEventArgs(button, _headerRow, -1));
                return;
            }
            if (e.X >= RowWidth)
                return;

            var y = HeaderHeight - _scrollOffset;
            for (var i = 0; i < _dataRows.Count; i++)
            {
                var row = _dataRows[i];
                var template = GetTemplate(row, ReferenceEquals(row, _selectedRow));
                if (template == null)
                    continue;
                var bounds = new Rectangle(0, y, RowWidth, template.Height);
                y += template.Height;
                if (!bounds.Contains(e.Location))
                    continue;
                var button = HitButton(template, bounds, e.Location);
                if (button != null)
                {
                    OnButtonClick(new CellEventArgs(button, row, i));
                    return;
                }
                SelectedRow = row;
                var handler = RowEntered;
                if (handler != null)
                    handler(this, new RowEnteredEventArgs(row, i));
                return;
            }
        }

        private static Cell HitButton(RowTemplate template, Rectangle rowBounds, Point point)
        {
            if (template == null)
                return null;
            // The last cell is drawn on top, so it is hit first.
            for (var i = template.CellTemplates.Count - 1; i >= 0; i--)
            {
                var cell = template.CellTemplates[i];
                if (cell is ButtonCell && cell.GetBounds(rowBounds).Contains(point))
                    return cell;
            }
            return null;
        }

        private void OnButtonClick(CellEventArgs args)
        {
            var handler = ButtonClick;
            if (handler != null)
                handler(this, args);
            Invalidate();
        }
    }
}
