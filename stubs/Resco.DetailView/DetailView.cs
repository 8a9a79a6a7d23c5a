// Stand-in for Resco's DetailView: a scrolling form of items laid out in lines, each item a label
// and a WinForms editor (text box, combo box, numeric box, date picker, check box or link) that
// the item keeps in step with its value and whose edits it reports through its Changed event.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using System.Xml;

namespace Resco.Controls.DetailView
{
    /// <summary>
    /// Lays out a scrolling Panel of items left to right, wrapping to a new line when an item asks
    /// for one or does not fit in the client width; an item with no ItemWidth takes the rest of the
    /// line. Adding, removing or clearing items through the collection sets or clears each item's
    /// owner and asks the view to relay out, unless a SuspendRedraw count is still above zero. Each
    /// item builds its host panel, label and editor only when the view first lays it out; until
    /// then its setters just store values. Setting a value writes it into the editor under a flag,
    /// so Changed fires for the user's edits and not for the item's own writes. A user edit is read
    /// back into the item's field, then Changed is raised with the item's index in the view, or -1
    /// when it has no owner.
    /// </summary>
    public enum ItemBorder
    {
        None,
        Bottom,
        Line,
        Underline,
        Underlined
    }

    public enum RescoItemStyle
    {
        Custom,
        Dark,
        LabelAndValue,
        LabelBox,
        Line,
        Office,
        Office2007,
        Outlook
    }

    public enum RescoComboBoxStyle
    {
        DropDownList,
        List
    }

    public enum RescoDateTimePickerStyle
    {
        Date,
        Time,
        DateTime
    }

    public enum RescoCheckBoxLocation
    {
        Left,
        Right,
        Position
    }

    public enum VerticalAlignment
    {
        Top,
        Center,
        Middle,
        Bottom
    }

    public enum ErrorBackground
    {
        None,
        Red,
        FullControl
    }

    public class ItemEventArgs : EventArgs
    {
        public ItemEventArgs(Item item, int index)
        {
            Item = item;
            Index = index;
        }

        public Item Item { get; private set; }

        public int Index { get; private set; }
    }

    public delegate void ItemEventHandler(object sender, ItemEventArgs e);

    public class ItemCollection : Collection<Item>
    {
        private readonly DetailView _owner;

        internal ItemCollection(DetailView owner)
        {
            _owner = owner;
        }

        /// <summary>The item with the given name, or null.</summary>
        public Item this[string name]
        {
            get
            {
                foreach (var item in this)
                    if (item.Name == name)
                        return item;
                return null;
            }
        }

        protected override void InsertItem(int index, Item item)
        {
            base.InsertItem(index, item);
            item.Owner = _owner;
            _owner.RequestLayout();
        }

        protected override void RemoveItem(int index)
        {
            this[index].Owner = null;
            base.RemoveItem(index);
            _owner.RequestLayout();
        }

        protected override void ClearItems()
        {
            foreach (var item in this)
                item.Owner = null;
            base.ClearItems();
            _owner.RequestLayout();
        }
    }

    public class DetailView : Panel
    {
        private readonly ItemCollection _items;
        private int _redrawSuspended;

        public DetailView()
        {
            _items = new ItemCollection(this);
            AutoScroll = true;
            BackColor = SystemColors.Window;
            LabelWidth = 80;
        }

        public event ItemEventHandler ItemClick;

        public ItemCollection Items
        {
            get { return _items; }
        }

        public int LabelWidth { get; set; }

        public int SeparatorWidth { get; set; }

        public bool KeyNavigation { get; set; }

        public bool KeyTabNavigation { get; set; }

        public bool TouchScrolling { get; set; }

        public void SuspendRedraw()
        {
            _redrawSuspended++;
        }

        public void ResumeRedraw()
        {
            if (_redrawSuspended > 0)
                _redrawSuspended--;
            RequestLayout();
        }

        /// <summary>Reads the items from an XML layout: ItemTextBox, ItemCheckBox and Item elements with Name, Label and Text attributes.</summary>
        public void LoadXml(string path)
        {
            var document = new XmlDocument();
            using (var stream = File.OpenRead(path))
                document.Load(stream);
            _items.Clear();
            foreach (XmlNode node in document.DocumentElement.ChildNodes)
            {
                var element = node as XmlElement;
                if (element == null)
                    continue;
                Item item;
                switch (element.Name)
                {
                    case "ItemTextBox":
                        item = new ItemTextBox();
                        break;
                    case "ItemCheckBox":
                        item = new ItemCheckBox();
                        break;
                    default:
                        item = new Item();
                        break;
                }
                item.Name = element.GetAttribute("Name");
                item.Label = element.GetAttribute("Label");
                item.Text = element.GetAttribute("Text");
                _items.Add(item);
            }
        }

        internal void RequestLayout()
        {
            if (_redrawSuspended == 0)
                LayoutItems();
        }

        internal void OnItemClick(Item item)
        {
            var handler = ItemClick;
            if (handler != null)
                handler(this, new ItemEventArgs(item, _items.IndexOf(item)));
        }

        internal int IndexOf(Item item)
        {
            return _items.IndexOf(item);
        }

        private void LayoutItems()
        {
            SuspendLayout();
            var scroll = AutoScrollPosition;
            var wanted = new HashSet<Control>();
            var width = ClientSize.Width;
            var x = 0;
            var y = scroll.Y;
            var lineHeight = 0;
            foreach (var item in _items)
            {
                if (!item.Visible)
                    continue;
                var itemWidth = item.ItemWidth > 0 ? item.ItemWidth : width - x;
                if (item.NewLine || x + itemWidth > width)
                {
                    y += lineHeight;
                    x = 0;
                    lineHeight = 0;
                    itemWidth = item.ItemWidth > 0 ? item.ItemWidth : width;
                }
                var host = item.GetHost();
                host.Bounds = new Rectangle(x + scroll.X, y, itemWidth, item.Height);
                if (host.Parent != this)
                    Controls.Add(host);
                wanted.Add(host);
                x += itemWidth;
                lineHeight = Math.Max(lineHeight, item.Height);
            }
            for (var i = Controls.Count - 1; i >= 0; i--)
            {
                if (!wanted.Contains(Controls[i]))
                    Controls.RemoveAt(i);
            }
            ResumeLayout();
        }

        protected override void OnResize(EventArgs eventargs)
        {
            base.OnResize(eventargs);
            RequestLayout();
        }
    }

    /// <summary>
    /// A line of the detail view: a label and a value. A plain item shows its text (or its value)
    /// as static text. Its controls are the view's: a disposed item stays shown while it is in
    /// the list.
    /// </summary>
    public class Item : System.ComponentModel.Component
    {
        private string _label = string.Empty;
        private string _text = string.Empty;
        private bool _enabled = true;
        private bool _visible = true;
        private int _height = 16;
        private Panel _host;
        private Label _labelControl;
        private Control _editor;
        private bool _syncing;

        public event ItemEventHandler Changed;

        public string Name { get; set; }

        public object Tag { get; set; }

        public RescoItemStyle Style { get; set; }

        public ItemBorder ItemBorder { get; set; }

        public int LabelWidth { get; set; }

        public Font LabelFont { get; set; }

        public Font TextFont { get; set; }

        public HorizontalAlignment LabelAlignment { get; set; }

        public HorizontalAlignment TextAlign { get; set; }

        public VerticalAlignment LineAlign { get; set; }

        public bool AutoHeight { get; set; }

        public int ItemWidth { get; set; }

        public bool NewLine { get; set; }

        public Item()
        {
            NewLine = true;
            LabelWidth = -1;
        }

        public int Height
        {
            get { return _height; }
            set
            {
                _height = value;
                Relayout();
            }
        }

        public string Label
        {
            get { return _label; }
            set
            {
                _label = value ?? string.Empty;
                if (_labelControl != null)
                    _labelControl.Text = _label;
                Relayout();
            }
        }

        public virtual string Text
        {
            get { return _text; }
            set
            {
                _text = value ?? string.Empty;
                SyncEditor();
            }
        }

        public virtual object Value
        {
            get { return Text; }
            set { Text = value == null ? string.Empty : value.ToString(); }
        }

        public bool Enabled
        {
            get { return _enabled; }
            set
            {
                _enabled = value;
                if (_editor != null)
                    _editor.Enabled = value;
            }
        }

        public bool Visible
        {
            get { return _visible; }
            set
            {
                _visible = value;
                Relayout();
            }
        }

        internal DetailView Owner { get; set; }

        public void SetFocus()
        {
            if (_editor != null)
                _editor.Focus();
        }

        protected Control Editor
        {
            get { return _editor; }
        }

        /// <summary>Makes the control that edits or shows the value.</summary>
        protected virtual Control CreateEditor()
        {
            return new Label { TextAlign = ContentAlignment.MiddleLeft, AutoEllipsis = true };
        }

        /// <summary>Puts the item's value into the editor.</summary>
        protected virtual void WriteEditor(Control editor)
        {
            editor.Text = _text;
        }

        /// <summary>Called by an editor when the user changed the value.</summary>
        protected void EditorChanged(Action readEditor)
        {
            if (_syncing)
                return;
            readEditor();
            OnChanged();
        }

        protected void OnChanged()
        {
            var handler = Changed;
            if (handler != null)
                handler(this, new ItemEventArgs(this, Owner == null ? -1 : Owner.IndexOf(this)));
        }

        protected void SyncEditor()
        {
            if (_editor == null)
                return;
            _syncing = true;
            try
            {
                WriteEditor(_editor);
            }
            finally
            {
                _syncing = false;
            }
        }

        protected void RaiseClick()
        {
            if (Owner != null)
                Owner.OnItemClick(this);
        }

        internal Control GetHost()
        {
            if (_host != null)
                return _host;
            _host = new Panel { BackColor = Color.Transparent };
            _labelControl = new Label { Text = _label, TextAlign = ContentAlignment.MiddleLeft, AutoEllipsis = true };
            if (LabelFont != null)
                _labelControl.Font = LabelFont;
            _editor = CreateEditor();
            if (TextFont != null)
                _editor.Font = TextFont;
            _editor.Enabled = _enabled;
            _host.Controls.Add(_editor);
            _host.Controls.Add(_labelControl);
            _host.Resize += (s, e) => ArrangeHost();
            _host.Paint += PaintBorder;
            _host.Click += (s, e) => RaiseClick();
            _labelControl.Click += (s, e) => RaiseClick();
            SyncEditor();
            ArrangeHost();
            return _host;
        }

        private void ArrangeHost()
        {
            var labelWidth = string.IsNullOrEmpty(_label) ? 0
                           : LabelWidth >= 0 ? LabelWidth
                           : Owner != null ? Owner.LabelWidth : 80;
            labelWidth = Math.Min(labelWidth, _host.Width);
            _labelControl.Visible = labelWidth > 0;
            _labelControl.Bounds = new Rectangle(0, 0, labelWidth, _host.Height);
            var editorHeight = _editor is TextBox && !((TextBox)_editor).Multiline ? Math.Min(_editor.PreferredSize.Height, _host.Height) : _host.Height;
            _editor.Bounds = new Rectangle(labelWidth, Math.Max(0, (_host.Height - editorHeight) / 2), _host.Width - labelWidth, editorHeight);
        }

        private void PaintBorder(object sender, PaintEventArgs e)
        {
            if (ItemBorder == ItemBorder.None)
                return;
            e.Graphics.DrawLine(SystemPens.ControlDark, 0, _host.Height - 1, _host.Width, _host.Height - 1);
        }

        private void Relayout()
        {
            if (Owner != null)
                Owner.RequestLayout();
        }
    }

    public class ItemTextBox : Item
    {
        private string _errorMessage;
        private bool _readOnly;

        public ItemTextBox()
        {
        }

        public ItemTextBox(string label)
        {
            Label = label;
        }

        public bool ReadOnly
        {
            get { return _readOnly; }
            set
            {
                _readOnly = value;
                var box = Editor as TextBox;
                if (box != null)
                    box.ReadOnly = value;
            }
        }

        public int MaxLength { get; set; }

        public bool MultiLine { get; set; }

        public bool WordWrap { get; set; }

        public ScrollBars ScrollBars { get; set; }

        public bool Border { get; set; }

        public ErrorBackground ErrorBackground { get; set; }

        public Color ErrorColor { get; set; }

        /// <summary>A non-empty message marks the box as in error (its background takes the error colour).</summary>
        public string ErrorMessage
        {
            get { return _errorMessage; }
            set
            {
                _errorMessage = value;
                ShowError();
            }
        }

        protected override Control CreateEditor()
        {
            var box = new TextBox { Multiline = MultiLine, WordWrap = WordWrap || MultiLine, ScrollBars = ScrollBars, ReadOnly = _readOnly };
            if (MaxLength > 0)
                box.MaxLength = MaxLength;
            box.TextChanged += (s, e) => EditorChanged(() => base.Text = box.Text);
            return box;
        }

        protected override void WriteEditor(Control editor)
        {
            editor.Text = Text;
            ShowError();
        }

        private void ShowError()
        {
            var box = Editor as TextBox;
            if (box == null)
                return;
            box.BackColor = string.IsNullOrEmpty(_errorMessage) ? SystemColors.Window
                          : ErrorColor.A != 0 ? ErrorColor : Color.Red;
        }
    }

    public class ItemComboBox : Item
    {
        private object _dataSource;
        private object _selectedItem;
        private RescoComboBoxStyle _dropDownStyle;

        public ItemComboBox()
        {
        }

        public ItemComboBox(string label, RescoComboBoxStyle style)
        {
            Label = label;
            _dropDownStyle = style;
        }

        public RescoComboBoxStyle DropDownStyle
        {
            get { return _dropDownStyle; }
            set { _dropDownStyle = value; }
        }

        public string DisplayMember { get; set; }

        /// <summary>The entries as strings; the same as a string list given as DataSource.</summary>
        public string[] StringData
        {
            get { return _dataSource as string[]; }
            set { DataSource = value; }
        }

        public object DataSource
        {
            get { return _dataSource; }
            set
            {
                _dataSource = value;
                var entries = Entries();
                if (_selectedItem != null && !entries.Contains(_selectedItem))
                    _selectedItem = null;
                SyncEditor();
            }
        }

        public object SelectedItem
        {
            get { return _selectedItem; }
            set
            {
                _selectedItem = value;
                SyncEditor();
            }
        }

        /// <summary>The selected entry; setting it selects the entry equal to the value.</summary>
        public override object Value
        {
            get { return _selectedItem; }
            set
            {
                _selectedItem = null;
                foreach (var entry in Entries())
                {
                    if (Equals(entry, value) || (entry != null && value != null && entry.ToString() == value.ToString()))
                    {
                        _selectedItem = entry;
                        break;
                    }
                }
                SyncEditor();
            }
        }

        public override string Text
        {
            get { return _selectedItem == null ? string.Empty : GetDisplay(_selectedItem); }
            set { Value = value; }
        }

        private IList Entries()
        {
            var list = _dataSource as IList;
            if (list != null)
                return list;
            var entries = new ArrayList();
            var enumerable = _dataSource as IEnumerable;
            if (enumerable != null)
                foreach (var entry in enumerable)
                    entries.Add(entry);
            return entries;
        }

        private string GetDisplay(object entry)
        {
            if (entry == null)
                return string.Empty;
            if (!string.IsNullOrEmpty(DisplayMember))
            {
                var property = entry.GetType().GetProperty(DisplayMember);
                if (property != null)
                    return Convert.ToString(property.GetValue(entry, null));
            }
            return entry.ToString();
        }

        protected override Control CreateEditor()
        {
            var combo = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList };
            combo.SelectedIndexChanged += (s, e) => EditorChanged(() =>
            {
                var entries = Entries();
                _selectedItem = combo.SelectedIndex >= 0 && combo.SelectedIndex < entries.Count ? entries[combo.SelectedIndex] : null;
            });
            return combo;
        }

        protected override void WriteEditor(Control editor)
        {
            var combo = (ComboBox)editor;
            combo.BeginUpdate();
            combo.Items.Clear();
            var entries = Entries();
            foreach (var entry in entries)
                combo.Items.Add(GetDisplay(entry));
            combo.SelectedIndex = _selectedItem == null ? -1 : entries.IndexOf(_selectedItem);
            combo.EndUpdate();
        }
    }

    public class ItemNumeric : Item
    {
        private decimal _value;
        private decimal _minimum;
        private decimal _maximum = 100;
        private int _decimalPlaces;
        private string _displayFormat;
        private Label _suffix;

        public decimal Minimum
        {
            get { return _minimum; }
            set
            {
                _minimum = value;
                NumericValue = _value;
            }
        }

        public decimal Maximum
        {
            get { return _maximum; }
            set
            {
                _maximum = value;
                NumericValue = _value;
            }
        }

        public int DecimalPlaces
        {
            get { return _decimalPlaces; }
            set
            {
                _decimalPlaces = value;
                SyncEditor();
            }
        }

        public int UpDownWidth { get; set; }

        /// <summary>The composite format the value is shown with, e.g. "{0} seconds": the text after the number is shown beside the box.</summary>
        public string DisplayFormat
        {
            get { return _displayFormat; }
            set
            {
                _displayFormat = value;
                SyncEditor();
            }
        }

        public decimal NumericValue
        {
            get { return _value; }
            set
            {
                _value = Math.Max(_minimum, Math.Min(_maximum, value));
                SyncEditor();
            }
        }

        public override object Value
        {
            get { return _value; }
            set { NumericValue = Convert.ToDecimal(value); }
        }

        public override string Text
        {
            get { return string.IsNullOrEmpty(_displayFormat) ? _value.ToString() : string.Format(_displayFormat, _value); }
            set
            {
                decimal parsed;
                if (decimal.TryParse(value, out parsed))
                    NumericValue = parsed;
            }
        }

        protected override Control CreateEditor()
        {
            var panel = new Panel();
            var box = new NumericUpDown { Dock = DockStyle.Fill };
            _suffix = new Label { Dock = DockStyle.Right, AutoSize = true, TextAlign = ContentAlignment.MiddleLeft };
            panel.Controls.Add(box);
            panel.Controls.Add(_suffix);
            box.ValueChanged += (s, e) => EditorChanged(() => _value = box.Value);
            return panel;
        }

        protected override void WriteEditor(Control editor)
        {
            var box = (NumericUpDown)editor.Controls[0];
            box.Minimum = _minimum;
            box.Maximum = _maximum;
            box.DecimalPlaces = _decimalPlaces;
            box.Value = _value;
            _suffix.Text = string.IsNullOrEmpty(_displayFormat) ? string.Empty : string.Format(_displayFormat, string.Empty).Trim();
        }
    }

    public class ItemDateTime : Item
    {
        private DateTime _dateTime = DateTime.Now;

        public ItemDateTime()
        {
        }

        public ItemDateTime(string label, RescoDateTimePickerStyle style)
        {
            Label = label;
            Format = style;
        }

        public RescoDateTimePickerStyle Format { get; set; }

        public bool AllowNoneDate { get; set; }

        public DateTime DateTime
        {
            get { return _dateTime; }
            set
            {
                _dateTime = value;
                SyncEditor();
            }
        }

        public override object Value
        {
            get { return _dateTime; }
            set { DateTime = value is DateTime ? (DateTime)value : Convert.ToDateTime(value); }
        }

        protected override Control CreateEditor()
        {
            var picker = new DateTimePicker { Format = Format == RescoDateTimePickerStyle.Time ? DateTimePickerFormat.Time : DateTimePickerFormat.Short };
            picker.ValueChanged += (s, e) => EditorChanged(() => _dateTime = picker.Value);
            return picker;
        }

        protected override void WriteEditor(Control editor)
        {
            var picker = (DateTimePicker)editor;
            if (_dateTime >= picker.MinDate && _dateTime <= picker.MaxDate)
                picker.Value = _dateTime;
        }
    }

    public class ItemCheckBox : Item
    {
        private CheckState _checkState;

        public bool ThreeState { get; set; }

        public bool QuickChange { get; set; }

        public RescoCheckBoxLocation CheckBoxLocation { get; set; }

        public CheckState CheckState
        {
            get { return _checkState; }
            set
            {
                _checkState = value;
                SyncEditor();
            }
        }

        public bool Checked
        {
            get { return _checkState != CheckState.Unchecked; }
            set { CheckState = value ? CheckState.Checked : CheckState.Unchecked; }
        }

        public override object Value
        {
            get { return Checked; }
            set { Checked = Convert.ToBoolean(value); }
        }

        protected override Control CreateEditor()
        {
            var box = new CheckBox { ThreeState = ThreeState };
            box.CheckStateChanged += (s, e) => EditorChanged(() => _checkState = box.CheckState);
            return box;
        }

        protected override void WriteEditor(Control editor)
        {
            var box = (CheckBox)editor;
            box.Text = Text;
            box.CheckState = _checkState;
        }
    }

    public class ItemLink : Item
    {
        public bool ButtonLike { get; set; }

        protected override Control CreateEditor()
        {
            Control link;
            if (ButtonLike)
                link = new Button();
            else
                link = new LinkLabel { TextAlign = ContentAlignment.MiddleCenter };
            link.Click += (s, e) => RaiseClick();
            return link;
        }
    }
}
