// Stand-in for DevExpress WPF controls 12.2 (DevExpress.Xpf.Grid): the data grid over an items
// source, its columns and its table view. Columns are made from the source's fields; the view keeps
// the focused row and reports its changes. Nothing is drawn.
using System;
using System.Collections;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace DevExpress.Xpf.Grid
{
    public delegate void FocusedRowChangedEventHandler(object sender, FocusedRowChangedEventArgs e);

    public class FocusedRowChangedEventArgs : RoutedEventArgs
    {
        public FocusedRowChangedEventArgs(object oldRow, object newRow)
        {
            OldRow = oldRow;
            NewRow = newRow;
        }

        public object OldRow { get; private set; }

        public object NewRow { get; private set; }
    }

    public class GridColumn : FrameworkContentElement
    {
        public static readonly DependencyProperty VisibleProperty =
            DependencyProperty.Register("Visible", typeof(bool), typeof(GridColumn), new PropertyMetadata(true));

        public string FieldName { get; set; }

        public object Header { get; set; }

        public bool Visible
        {
            get { return (bool)GetValue(VisibleProperty); }
            set { SetValue(VisibleProperty, value); }
        }
    }

    public abstract class GridViewBase : Control
    {
        private int _focusedRowHandle = -1;

        public event FocusedRowChangedEventHandler FocusedRowChanged;

        public GridControl Grid { get; internal set; }

        public int FocusedRowHandle
        {
            get { return _focusedRowHandle; }
            set
            {
                var oldRow = Grid == null ? null : Grid.GetRow(_focusedRowHandle);
                _focusedRowHandle = value;
                var newRow = Grid == null ? null : Grid.GetRow(value);
                var handler = FocusedRowChanged;
                if (handler != null && !Equals(oldRow, newRow))
                {
                    handler(this, new FocusedRowChangedEventArgs(oldRow, newRow));
                }
            }
        }

        public void MoveLastRow()
        {
            if (Grid != null)
            {
                FocusedRowHandle = Grid.VisibleRowCount - 1;
            }
        }
    }

    public class TableView : GridViewBase
    {
    }

    public class GridControl : Control
    {
        public static readonly DependencyProperty ItemsSourceProperty =
            DependencyProperty.Register("ItemsSource", typeof(object), typeof(GridControl),
                new PropertyMetadata(null, (d, e) => ((GridControl)d).OnItemsSourceChanged()));

        private readonly ObservableCollection<GridColumn> _columns = new ObservableCollection<GridColumn>();
        private GridViewBase _view;

        public GridControl()
        {
            View = new TableView();
        }

        public event RoutedEventHandler ColumnsPopulated;
        public event RoutedEventHandler EndSorting;

        public object ItemsSource
        {
            get { return GetValue(ItemsSourceProperty); }
            set { SetValue(ItemsSourceProperty, value); }
        }

        public bool AutoPopulateColumns { get; set; }

        public ObservableCollection<GridColumn> Columns
        {
            get { return _columns; }
        }

        public GridViewBase View
        {
            get { return _view; }
            set
            {
                _view = value;
                if (_view != null)
                {
                    _view.Grid = this;
                }
            }
        }

        public int VisibleRowCount
        {
            get { return Rows().Count; }
        }

        public object GetRow(int rowHandle)
        {
            var rows = Rows();
            return rowHandle >= 0 && rowHandle < rows.Count ? rows[rowHandle] : null;
        }

        public object GetFocusedRow()
        {
            return View == null ? null : GetRow(View.FocusedRowHandle);
        }

        /// <summary>Makes one column per field of the source: the columns of a data view, else the properties of its rows.</summary>
        public void PopulateColumns()
        {
            _columns.Clear();
            foreach (var name in FieldNames())
            {
                _columns.Add(new GridColumn { FieldName = name, Header = name });
            }

            var handler = ColumnsPopulated;
            if (handler != null)
            {
                handler(this, new RoutedEventArgs());
            }
        }

        /// <summary>Drops the sort of a data view source, so rows come in the source's order.</summary>
        public void ClearSorting()
        {
            var dataView = ItemsSource as DataView;
            if (dataView != null)
            {
                dataView.Sort = string.Empty;
            }

            var handler = EndSorting;
            if (handler != null)
            {
                handler(this, new RoutedEventArgs());
            }
        }

        private void OnItemsSourceChanged()
        {
            if (AutoPopulateColumns)
            {
                PopulateColumns();
            }
        }

        private IList Rows()
        {
            var source = ItemsSource;
            if (source is IListSource)
            {
                source = ((IListSource)source).GetList();
            }
            if (source is IList)
            {
                return (IList)source;
            }
            return source is IEnumerable ? ((IEnumerable)source).Cast<object>().ToList() : new object[0];
        }

        private string[] FieldNames()
        {
            var source = ItemsSource;
            var dataView = source as DataView ?? (source as DataTable)?.DefaultView;
            if (dataView != null)
            {
                return dataView.Table.Columns.Cast<DataColumn>().Select(c => c.ColumnName).ToArray();
            }

            var first = Rows().Cast<object>().FirstOrDefault();
            return first == null
                ? new string[0]
                : TypeDescriptor.GetProperties(first).Cast<PropertyDescriptor>().Select(p => p.Name).ToArray();
        }
    }
}
