/*
 * Creates a geodatabase table from a definition string and hands it to a caller-supplied action.
 * When prepareForInsert is true, the table holds a write lock and load-only mode while the action
 * runs.
 */
using System;
using Esri.FileGDB;

namespace SELVEREN.Aspect.GdbExporterApp.GdbStrategy {
    internal class TableCreateStrategy : TableStrategy {

        private readonly string _tableDefinition;
        private readonly bool _lock;

        public TableCreateStrategy(Geodatabase geodatabase, string tableName, string tableDefinition, bool prepareForInsert) : base(geodatabase, tableName) {
            _tableDefinition = tableDefinition;
            _lock = prepareForInsert;

        }

        public void Apply(Action<Table> strategy) {
            Table table = null;
            bool success = false;

            try {

                // The inner finally undoes the lock and closes the table even if the action
                // throws, then sets success. The outer finally repeats that cleanup only when the
                // inner cleanup itself threw before success was set. If CreateTable throws, table
                // stays null and nothing is cleaned up.
                using (table = _geodatabase.CreateTable(_tableDefinition)) {
                    try {

                        if (_lock) {
                            table.SetWriteLock();

                            table.LoadOnlyMode(true);
                        }
                        strategy(table);
                    }
                    finally {
                        if (_lock) {
                            table.LoadOnlyMode(false);

                            table.FreeWriteLock();
                        }
                        table.Close();
                        success = true;
                    }
                }
            }
            finally {
                if (table != null && success == false) {
                    if (_lock) {
                        table.LoadOnlyMode(false);

                        table.FreeWriteLock();
                    }
                    table.Close();
                }
            }
        }
    }
}
