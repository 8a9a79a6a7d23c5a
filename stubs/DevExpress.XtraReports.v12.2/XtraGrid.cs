// Stand-in for the DevExpress WinForms grid 12.2 (DevExpress.XtraGrid), as a report hosts it to
// print a table: the grid control over a data source and its grid view with print appearances.
// The view reads rows from the source and asks CalcRowHeight for each row's printed height.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using DevExpress.LookAndFeel;
using DevExpress.Utils;
using DevExpress.XtraGrid.Views.Base;

namespace DevExpress.XtraGrid
{
    public class GridControl : System.Windows.Forms.Control, ISupportInitialize
    {
        private BaseView _mainView;

        public GridControl()
        {
            LookAndFeel = new UserLookAndFeel();
            ViewCollection = new List<BaseView>();
        }

        public UserLookAndFeel LookAndFeel { get; private set; }

        public List<BaseView> ViewCollection { get; private set; }

        public object DataSource { get; set; }

        public BaseView MainView
        {
            get { return _mainView; }
            set
            {
                _mainView = value;
                if (value != null)
                {
                    value.GridControl = this;
                }
            }
        }

        /// <summary>The rows of the data source: a data table's or view's rows, or the items of a list.</summary>
        internal IList GetRows()
        {
            var source = DataSource;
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

        /// <summary>
        /// BeginInit and EndInit do nothing in this stub, whereas the library's grid control holds
        /// back layout and data binding between the two calls.
        /// </summary>
        void ISupportInitialize.BeginInit()
        {
        }

        void ISupportInitialize.EndInit()
        {
        }
    }
}

namespace DevExpress.XtraGrid.Views.Base
{
    public abstract class BaseView : Component, ISupportInitialize
    {
        public string Name { get; set; }

        public GridControl GridControl { get; set; }

        public int RowCount
        {
            // Counts every row of the data source, whereas the library's views count only the rows
            // they display once their filter is applied.
            get { return GridControl == null ? 0 : GridControl.GetRows().Count; }
        }

        public object GetRow(int rowHandle)
        {
            if (GridControl == null)
            {
                return null;
            }

            var rows = GridControl.GetRows();
            return rowHandle >= 0 && rowHandle < rows.Count ? rows[rowHandle] : null;
        }

        /// <summary>
        /// As on the grid control, these calls do nothing here, unlike the library's views.
        /// </summary>
        void ISupportInitialize.BeginInit()
        {
        }

        void ISupportInitialize.EndInit()
        {
        }
    }
}

namespace DevExpress.XtraGrid.Views.Grid
{
    public delegate void RowHeightEventHandler(object sender, RowHeightEventArgs e);

    public class RowHeightEventArgs : EventArgs
    {
        public RowHeightEventArgs(int rowHandle, int rowHeight)
        {
            RowHandle = rowHandle;
            RowHeight = rowHeight;
        }

        public int RowHandle { get; private set; }

        public int RowHeight { get; set; }
    }

    public class AppearanceOptions
    {
        public bool UseBackColor { get; set; }

        public bool UseFont { get; set; }

        public bool UseTextOptions { get; set; }
    }

    public class TextOptions
    {
        public WordWrap WordWrap { get; set; }

        public HorzAlignment HAlignment { get; set; }

        public VertAlignment VAlignment { get; set; }
    }

    public class AppearanceObject
    {
        public AppearanceObject()
        {
            Options = new AppearanceOptions();
            TextOptions = new TextOptions();
        }

        public Color BackColor { get; set; }

        public Font Font { get; set; }

        public AppearanceOptions Options { get; private set; }

        public TextOptions TextOptions { get; private set; }
    }

    public class GridViewPrintAppearances
    {
        public AppearanceObject EvenRow { get; } = new AppearanceObject();

        public AppearanceObject OddRow { get; } = new AppearanceObject();

        public AppearanceObject FilterPanel { get; } = new AppearanceObject();

        public AppearanceObject FooterPanel { get; } = new AppearanceObject();

        public AppearanceObject GroupFooter { get; } = new AppearanceObject();

        public AppearanceObject GroupRow { get; } = new AppearanceObject();

        public AppearanceObject HeaderPanel { get; } = new AppearanceObject();

        public AppearanceObject Lines { get; } = new AppearanceObject();

        public AppearanceObject Preview { get; } = new AppearanceObject();

        public AppearanceObject Row { get; } = new AppearanceObject();
    }

    public class GridOptionsPrint
    {
        public bool EnableAppearanceEvenRow { get; set; }

        public bool EnableAppearanceOddRow { get; set; }

        public bool PrintFooter { get; set; } = true;

        public bool PrintGroupFooter { get; set; } = true;

        public bool PrintHeader { get; set; } = true;

        public bool UsePrintStyles { get; set; }
    }

    public class GridOptionsSelection
    {
        public bool EnableAppearanceFocusedCell { get; set; } = true;

        public bool EnableAppearanceFocusedRow { get; set; } = true;
    }

    public class GridView : BaseView
    {
        public const int DefaultRowHeight = 20;

        public GridView()
        {
            AppearancePrint = new GridViewPrintAppearances();
            OptionsPrint = new GridOptionsPrint();
            OptionsSelection = new GridOptionsSelection();
        }

        public event RowHeightEventHandler CalcRowHeight;

        public GridViewPrintAppearances AppearancePrint { get; private set; }

        public GridOptionsPrint OptionsPrint { get; private set; }

        public GridOptionsSelection OptionsSelection { get; private set; }

        /// <summary>The printed height of a row: the default, as CalcRowHeight leaves or sets it.</summary>
        public int GetRowHeight(int rowHandle)
        {
            // Each row starts at a fixed 20 here, whereas the library starts the CalcRowHeight
            // arguments at a height worked out from the row's appearance and contents.
            var args = new RowHeightEventArgs(rowHandle, DefaultRowHeight);
            var handler = CalcRowHeight;
            if (handler != null)
            {
                handler(this, args);
            }
            return args.RowHeight;
        }
    }
}
