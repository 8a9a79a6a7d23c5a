// Stand-in for ComponentOne WPF FlexGrid (C1FlexGrid, Column, Row/GroupRow, C1FlexGridFilter): a plain
// control that holds its columns and builds its rows (group rows first) from the items source.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.componentone.com/winfx/2006/xaml", "C1.WPF.FlexGrid")]

namespace C1.WPF.FlexGrid
{
    public class Column
    {
        public string ColumnName { get; set; }
        public object Header { get; set; }
        public BindingBase Binding { get; set; }
        public double MinWidth { get; set; }
        public GridLength Width { get; set; } = GridLength.Auto;
        public bool IsReadOnly { get; set; }
        public string Format { get; set; }
    }

    public class ColumnCollection : ObservableCollection<Column>
    {
        public Column this[string columnName] => this.FirstOrDefault(c => c.ColumnName == columnName);
    }

    public class Row
    {
        public Row(object dataItem) { DataItem = dataItem; }
        public object DataItem { get; }
    }

    public class GroupRow : Row
    {
        public GroupRow(CollectionViewGroup group) : base(group) { Group = group; }
        public CollectionViewGroup Group { get; }
        /// <summary>
        /// Only stored here: collapsing hides no child rows, unlike the real grid.
        /// </summary>
        public bool IsCollapsed { get; set; }
    }

    public class RowCollection : ObservableCollection<Row> { }

    [ContentProperty(nameof(Columns))]
    public class C1FlexGrid : Control
    {
        /// <summary>
        /// Rows are rebuilt only when ItemsSource is replaced, not when its items change, unlike
        /// the real grid, which tracks collection changes.
        /// </summary>
        public static readonly DependencyProperty ItemsSourceProperty = DependencyProperty.Register(nameof(ItemsSource), typeof(IEnumerable), typeof(C1FlexGrid),
            new PropertyMetadata(null, (d, e) => ((C1FlexGrid)d).LoadRows()));

        public IEnumerable ItemsSource { get => (IEnumerable)GetValue(ItemsSourceProperty); set => SetValue(ItemsSourceProperty, value); }
        /// <summary>
        /// Only stored here: no columns or child rows are built, unlike the real grid, which builds
        /// both.
        /// </summary>
        public bool AutoGenerateColumns { get; set; } = true;
        public string ChildItemsPath { get; set; }
        public ColumnCollection Columns { get; } = new ColumnCollection();
        public RowCollection Rows { get; } = new RowCollection();
        public IList SelectedItems { get; } = new List<object>();

        public event EventHandler LoadedRows;

        private void LoadRows()
        {
            Rows.Clear();
            SelectedItems.Clear();
            if (ItemsSource is ICollectionView view && view.Groups != null)
            {
                foreach (CollectionViewGroup group in view.Groups)
                {
                    Rows.Add(new GroupRow(group));
                    foreach (var item in group.Items) Rows.Add(new Row(item));
                }
            }
            else if (ItemsSource != null)
            {
                foreach (var item in ItemsSource) Rows.Add(new Row(item));
            }
            LoadedRows?.Invoke(this, EventArgs.Empty);
        }
    }

    public enum FilterType { None, Condition, Value, Both }

    public enum ConditionOperator { Equals, NotEquals, GreaterThan, GreaterThanOrEqual, LessThan, LessThanOrEqual, BeginsWith, EndsWith, Contains, DoesNotContain }

    public class FilterCondition
    {
        public ConditionOperator Operator { get; set; }
        public object Value { get; set; }
    }

    public class ConditionFilter
    {
        public FilterCondition Condition1 { get; } = new FilterCondition();
        public FilterCondition Condition2 { get; } = new FilterCondition();
    }

    public class ColumnFilter
    {
        public ColumnFilter(Column column) { Column = column; }
        public Column Column { get; }
        public FilterType FilterType { get; set; } = FilterType.Both;
        public ConditionFilter ConditionFilter { get; } = new ConditionFilter();
    }

    /// <summary>
    /// Filters are only stored here; the real filter hides rows that do not match.
    /// </summary>
    public class C1FlexGridFilter : FrameworkElement
    {
        private readonly Dictionary<Column, ColumnFilter> _filters = new Dictionary<Column, ColumnFilter>();

        public ColumnFilter GetColumnFilter(Column column)
        {
            if (column == null) throw new ArgumentNullException(nameof(column));
            if (!_filters.TryGetValue(column, out var filter)) _filters[column] = filter = new ColumnFilter(column);
            return filter;
        }
    }
}
