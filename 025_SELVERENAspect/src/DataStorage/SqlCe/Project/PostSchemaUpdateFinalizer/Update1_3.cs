/*
 * Moves label text into the Labels table after a schema update, and does nothing unless the
 * database is a SqlCeDatabase. It first reads the id and client id of every Parts row. For each
 * pair it looks up a "Label" row in StringDataTags, keeps that row's first column, and deletes the
 * matching DataTags row. It then inserts every kept value into Labels in one batch.
 */
using System;
using System.Collections.Generic;
using SELVEREN.Common.Data;
using SELVEREN.Common.Data.Schema;
using SELVEREN.Common.Data.SqlCe;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Project.PostSchemaUpdateFinalizer
{
    public class Update1_3 : IPostSchemaUpdateFinalizer
    {
        public void FinalizeSchemaUpdate(Database database)
        {
            SqlCeDatabase sdb = database as SqlCeDatabase;
            if ( sdb == null )
                return;

            // All keys are gathered and the Parts result set is closed before any other table is
            // read or changed.
            List<Key> keys = new List<Key>();
            using ( var command = sdb.GetCommand() )
            using ( var results = sdb.GetResultSetForTable( command, "Parts" ) )
            {
                while ( results.Read() )
                {
                    int id = results.GetInt32( 0 );
                    Guid clientId = results.GetGuid( 1 );

                    keys.Add( new Key( id, clientId ) );
                }
            }

            Dictionary<Key, string> valuesToSet = new Dictionary<Key, string>();
            const string tagTemplate = "Label";

            foreach ( Key key in keys )
            {
                // The same three values are the key lookup for both StringDataTags and DataTags.
                object[] values = new object[] { tagTemplate, key.Id, key.ClientId };

                using ( var command = sdb.GetCommand() )
                using ( var results = sdb.GetMatchingResultSet( command, "StringDataTags", "PK_StringDataTags",
                    values ) )
                {
                    // if there's a match, keep the value for the Labels table
                    if ( results.Read() )
                    {
                        string value = results.GetString( 0 );
                        // Dictionary.Add throws if an equal key is already present.
                        valuesToSet.Add( key, value );
                    }
                }

                // delete the dirty data record
                using ( var command = sdb.GetCommand() )
                using ( var results = sdb.GetMatchingResultSet( command, "DataTags", "PK_DataTags", values ) )
                {
                    // The DataTags row is deleted whether or not a StringDataTags value was found.
                    if(results.Read())
                        sdb.DeleteRecord( results, false );
                }
            }

            // With nothing collected, the Labels table is never opened.
            if ( valuesToSet.Count == 0 )
                return;

            using ( var command = sdb.GetCommand() )
            {
                using ( var rs = sdb.GetResultSetForTable( command, "Labels" ) )
                {
                    foreach ( var pair in valuesToSet )
                    {
                        // Each new row holds id, client id and label text in columns 0 to 2.
                        // UpdateResultSet is called once, after all inserts.
                        var record = sdb.GetUpdatableRecord( rs );
                        record.SetInt32( 0, pair.Key.Id );
                        record.SetGuid( 1, pair.Key.ClientId );
                        record.SetString( 2, pair.Value );

                        sdb.InsertUpdatableRecord( rs, record );
                    }

                    sdb.UpdateResultSet( rs );
                }
            }
        }
    }
}
