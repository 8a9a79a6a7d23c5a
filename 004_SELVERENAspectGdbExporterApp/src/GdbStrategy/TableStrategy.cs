using System;
using System.Linq;
using Esri.FileGDB;

namespace SELVEREN.Aspect.GdbExporterApp.GdbStrategy
{
    // Interesting side note on why this class exists when there is already an AccessTable interface:
    // - Reading and writing to/from the same table creates an exclusive lock
    // - If we only need a short-lived table, Write Locks are probably overkill due to the performance penalty.
    // - In our case, we only need write locks in the point (edge?) case where we are saving particular table with values or fields
    // - If we always write lock, hundreds of contention locks are generated creating contention that slows down the app.
    // - So we use this when we need to temporarily access the Esri.File Geodatabase
    internal class TableStrategy : IFileGeodatabaseStrategy<Table>
    {
        protected readonly Geodatabase _geodatabase;
        protected readonly string _tableName;

        public TableStrategy(Geodatabase geodatabase, string tableName)
        {
            _geodatabase = geodatabase;
            _tableName = tableName;
        }

        /// <summary>
        /// Opens the table without a write lock, runs the action, and always closes the table even
        /// if the action throws.
        /// </summary>
        public void Apply(Action<Table> strategy)
        {
            using (var table = _geodatabase.OpenTable(_tableName))
            {
                try
                {                   
                    strategy(table);
                }
                finally
                {
                    table.Close();   
                }
            }
        }
    }

    /// <summary>
    /// Table access for bulk inserts: holds a write lock and load-only mode while the action runs.
    /// </summary>
    internal class TableInsertStrategy : TableStrategy
    {
        public TableInsertStrategy(Geodatabase geodatabase, string tableName)
            : base(geodatabase, tableName)
        {
        }

        /// <summary>
        /// This hides the base Apply instead of overriding it, so a call made through a
        /// TableStrategy or IFileGeodatabaseStrategy reference runs the unlocked version.
        /// </summary>
        public new void Apply(Action<Table> strategy)
        {
            using (var table = _geodatabase.OpenTable(_tableName))
            {
                try
                {
                    table.SetWriteLock();
                    table.LoadOnlyMode(true);
                    strategy(table);
                }
                finally
                {
                    // Load-only mode is turned off before the lock is freed, and both steps run
                    // even if the action throws.
                    table.LoadOnlyMode(false);
                    table.FreeWriteLock();
                    table.Close();
                }
            }
        }
    }

    /// <summary>
    /// Names the fields to return and a where clause to filter rows; "*" selects all fields and
    /// "1=1" matches every row.
    /// </summary>
    internal class QueryFilter
    {
        public string Subfields { get; private set; }
        public string WhereClause { get; private set; }

        private QueryFilter(string subfields, string whereClause)
        {
            Subfields = subfields;
            WhereClause = whereClause;

        }
        public static QueryFilter Create(string subfields, string whereClause)
        {
            return new QueryFilter(subfields, whereClause);
        }

        public static QueryFilter CreateDeliverAll()
        {
            return new QueryFilter("*", "1=1");
        }

        public static QueryFilter CreateSpecialFieldsOnly(string subfields)
        {
            return new QueryFilter(subfields, "1=1");
        }

        public static QueryFilter CreateSpecialRowsOnly(string whereClause)
        {
            return new QueryFilter("*", whereClause);
        }
    }


}
