/*
 * Supplies the list of project tables that a full sync provisions, through the GetTableList
 * override of the base provisioner.
 */
using System.Collections.Generic;

namespace SELVEREN.Aspect.Synchronization
{
    public class SqlCeProjectFullSyncProvisioner : SqlCeFullSyncProvisioner
    {
        protected override IList<string> GetTableList()
        {
            // A new list is built on each call, so a caller that adds or removes tables changes
            // only its own copy and not the list that later calls return.
            IList<string> tables = new List<string>();
            tables.Add("SymbolSettings");
            tables.Add("PartTypes");
            tables.Add("ProjectInfo");
            tables.Add("Parts");
            tables.Add("DataTags");
            tables.Add("BinaryDataTags");
            tables.Add("DateTimeDataTags");
            tables.Add("DoubleDataTags");
            tables.Add("ImageDataTags");
            tables.Add("IntegerDataTags");
            tables.Add("StringDataTags");
            tables.Add("Labels");
            
            return tables;
        }
    }
}
