// Stand-in for ComponentOne WPF DataGrid (C1DataGrid and its text, date and template columns): a plain
// control holding its items, columns and selection; SortBy sorts the items' default view.
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Markup;

namespace C1.WPF.DataGrid
{
    public enum DataGridSelectionMode { None, SingleCell, SingleRow, SingleColumn, SingleRange, MultiRow, MultiColumn, MultiRange }

    public enum DataGridSortDirection { None, Ascending, Descending }

    public abstract class DataGridColumn : DependencyObject
    {
        public object Header { get; set; }
        public bool IsReadOnly { get; set; }
        public DataGridLength Width { get; set; } = DataGridLength.Auto;
        public string SortMemberPath { get; set; }
    }

    public abstract class DataGridBoundColumn : DataGridColumn
    {
        private BindingBase _binding;
        public BindingBase Binding
        {
            get => _binding;
            set { _binding = value; if (SortMemberPath == null && value is Binding b) SortMemberPath = b.Path?.Path; }
        }
    }

    public class DataGridTextColumn : DataGridBoundColumn { }

    public class DataGridDateTimeColumn : DataGridBoundColumn { }

    public class DataGridTemplateColumn : DataGridColumn
    {
        public DataTemplate CellTemplate { get; set; }
    }

    [ContentProperty(nameof(Columns))]
    public class C1DataGrid : Control
    {
        public static readonly DependencyProperty ItemsSourceProperty = DependencyProperty.Register(nameof(ItemsSource), typeof(IEnumerable), typeof(C1DataGrid));

        public IEnumerable ItemsSource { get => (IEnumerable)GetValue(ItemsSourceProperty); set => SetValue(ItemsSourceProperty, value); }
        /// <summary>
        /// Only stored here: no columns are made from the items, unlike the real grid, which
        /// generates them when this is true.
        /// </summary>
        public bool AutoGenerateColumns { get; set; } = true;
        public DataGridSelectionMode SelectionMode { get; set; } = DataGridSelectionMode.MultiRow;
        public ObservableCollection<DataGridColumn> Columns { get; } = new ObservableCollection<DataGridColumn>();
        /// <summary>
        /// Nothing fills this list in the stub, as no rows are shown; the real grid lists the rows
        /// selected.
        /// </summary>
        public IList SelectedItems { get; } = new List<object>();

        public void SortBy(DataGridColumn column, DataGridSortDirection direction)
        {
            if (ItemsSource == null || column?.SortMemberPath == null) return;
            var view = CollectionViewSource.GetDefaultView(ItemsSource);
            view.SortDescriptions.Clear();
            if (direction != DataGridSortDirection.None)
                view.SortDescriptions.Add(new SortDescription(column.SortMemberPath, direction == DataGridSortDirection.Ascending ? ListSortDirection.Ascending : ListSortDirection.Descending));
        }
    }
}
