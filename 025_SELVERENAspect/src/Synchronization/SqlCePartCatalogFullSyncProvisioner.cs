/*
 * Supplies the eight part-catalog tables to the full-sync provisioner. The scope description adds
 * their table descriptions in exactly the order listed here, from SymbolSettings through
 * CategoryValues.
 */
using System.Collections.Generic;

namespace SELVEREN.Aspect.Synchronization
{
    public class SqlCePartCatalogFullSyncProvisioner : SqlCeFullSyncProvisioner
    {
        protected override IList<string> GetTableList()
        {
            IList<string> tableList = new List<string>();

            tableList.Add("SymbolSettings");
            tableList.Add("PartTypes");
            tableList.Add("CatalogInfo");
            tableList.Add("Parts");
            tableList.Add("AdditionalInfoFields");
            tableList.Add("SelectableValues");
            tableList.Add("Categories");
            tableList.Add("CategoryValues");

            return tableList;
        }
    }
}
