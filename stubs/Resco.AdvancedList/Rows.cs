// Stand-in for Resco's AdvancedList rows: a row holds its values (an array named through a
// Mapping, or a data source item read by property name) and the templates it is drawn with.
using System;
using System.Collections;
using System.Collections.ObjectModel;
using System.Reflection;

namespace Resco.Controls.AdvancedList
{
    /// <summary>Names the positions of a row's values.</summary>
    public class Mapping
    {
        private readonly string[] _names;

        public Mapping(string[] names)
        {
            _names = names ?? new string[0];
        }

        public int IndexOf(string name)
        {
            return Array.IndexOf(_names, name);
        }
    }

    public class Row
    {
        private readonly object[] _data;
        private readonly Mapping _mapping;
        private readonly IList _source;
        private readonly int _sourceIndex;

        public Row(int templateIndex, int selectedTemplateIndex, object[] data, Mapping mapping)
        {
            TemplateIndex = templateIndex;
            SelectedTemplateIndex = selectedTemplateIndex;
            _data = data == null ? new object[0] : (object[])data.Clone();
            _mapping = mapping;
        }

        /// <summary>
        /// A row for a data source item, drawn with the list's current templates; it shows
        /// whatever item the source holds at its index when drawn.
        /// </summary>
        internal Row(IList source, int sourceIndex)
        {
            TemplateIndex = -1;
            SelectedTemplateIndex = -1;
            _source = source;
            _sourceIndex = sourceIndex;
        }

        private object SourceItem
        {
            get { return _source != null && _sourceIndex < _source.Count ? _source[_sourceIndex] : null; }
        }

        public int TemplateIndex { get; set; }

        public int SelectedTemplateIndex { get; set; }

        public object this[int index]
        {
            get
            {
                if (_data != null)
                    return index >= 0 && index < _data.Length ? _data[index] : null;
                // A data source item's columns are its public properties, in order.
                var item = SourceItem;
                var properties = item == null ? new PropertyInfo[0] : item.GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance);
                return index >= 0 && index < properties.Length ? properties[index].GetValue(item, null) : null;
            }
            set
            {
                if (_data != null && index >= 0 && index < _data.Length)
                    _data[index] = value;
            }
        }

        public object this[string name]
        {
            get
            {
                if (_source != null)
                {
                    var item = SourceItem;
                    var property = item == null ? null : item.GetType().GetProperty(name, BindingFlags.Public | BindingFlags.Instance);
                    return property == null ? null : property.GetValue(item, null);
                }
                return _mapping == null ? null : this[_mapping.IndexOf(name)];
            }
        }
    }

    public class HeaderRow : Row
    {
        public HeaderRow(int templateIndex, string[] data)
            : base(templateIndex, templateIndex, data, null)
        {
        }
    }

    public class RowCollection : Collection<Row>
    {
        private readonly AdvancedList _owner;

        internal RowCollection(AdvancedList owner)
        {
            _owner = owner;
        }

        protected override void InsertItem(int index, Row item)
        {
            base.InsertItem(index, item);
            _owner.RowsChanged();
        }

        protected override void RemoveItem(int index)
        {
            base.RemoveItem(index);
            _owner.RowsChanged();
        }

        protected override void ClearItems()
        {
            base.ClearItems();
            _owner.RowsChanged();
        }
    }

    public class RowEventArgs : EventArgs
    {
        public RowEventArgs(Row row, int rowIndex)
        {
            Row = row;
            RowIndex = rowIndex;
        }

        public Row Row { get; private set; }

        public int RowIndex { get; private set; }
    }

    public class RowEnteredEventArgs : RowEventArgs
    {
        public RowEnteredEventArgs(Row row, int rowIndex)
            : base(row, rowIndex)
        {
        }
    }

    public class CellEventArgs : EventArgs
    {
        public CellEventArgs(Cell cell, Row row, int rowIndex)
        {
            Cell = cell;
            Row = row;
            RowIndex = rowIndex;
        }

        public Cell Cell { get; private set; }

        public Row Row { get; private set; }

        /// <summary>The row's index, -1 for the header.</summary>
        public int RowIndex { get; private set; }
    }

    public delegate void RowEventHandler(object sender, RowEventArgs e);

    public delegate void RowEnteredEventHandler(object sender, RowEnteredEventArgs e);

    public delegate void ButtonEventHandler(object sender, CellEventArgs e);
}
