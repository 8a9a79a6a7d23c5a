/*
 * Runs a search on a FileGDB table using fixed subfields, where clause and row-instance value, and
 * hands the resulting row collection to a callback. It disposes the collection when the callback
 * returns. Instances come only from the two static factories.
 */
using System;
using Esri.FileGDB;

namespace SELVEREN.Aspect.GdbExporterApp.GdbStrategy
{
    internal class RowCollectionStrategy : IFileGeodatabaseStrategy<RowCollection>
    {
        private readonly Table _table;
        private readonly QueryFilter _filter;
        private readonly RowInstance _restriction;

        private RowCollectionStrategy(Table table, QueryFilter filter, RowInstance restriction)
        {
            _table = table;
            _filter = filter;
            _restriction = restriction;
        }

        public static RowCollectionStrategy Create(Table table, QueryFilter filter, RowInstance restriction)
        {
            return new RowCollectionStrategy(table, filter, restriction);
        }
        
        public static RowCollectionStrategy CreateRecycleAll(Table table)
        {
            return new RowCollectionStrategy(table, QueryFilter.CreateDeliverAll(), 0);
        }
        
        /// <summary>
        /// Rows are valid only inside the callback. The collection is disposed when the callback
        /// returns or throws, so the callback must not keep it.
        /// </summary>
        public void Apply(Action<RowCollection> strategy)
        {
            using (var rowB=_table.Search(_filter.Subfields, _filter.WhereClause,_restriction))
            {
                strategy(rowB);
            }
        }
    }
}
