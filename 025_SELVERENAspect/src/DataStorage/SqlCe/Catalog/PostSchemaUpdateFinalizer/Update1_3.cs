/*
 * After a catalog database's schema update, gives the catalog a new Guid and a name taken from its
 * file name, with fixed display names for two known file names, then writes the changed info back.
 */
using System;
using System.IO;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Properties;
using SELVEREN.Common.Data;
using SELVEREN.Common.Data.Schema;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Catalog.PostSchemaUpdateFinalizer
{
    public class Update1_3 : IPostSchemaUpdateFinalizer
    {
        public void FinalizeSchemaUpdate(Database database)
        {
            var sqlCeCatalogStorage = database as SqlCeCatalogStorage;
            if (sqlCeCatalogStorage == null)
            {
                throw new ArgumentException("The database was not a catalog database.", "sqlCeDatabase");
            }

            string catalogName = Path.GetFileNameWithoutExtension(sqlCeCatalogStorage.FileName);

            CatalogInfo catalogInfo = sqlCeCatalogStorage.GetCatalogInfo();
            // Every catalog gets a fresh Id here, except custompartcatalog, whose Id is replaced
            // below by a reserved Guid.
            catalogInfo.Id = Guid.NewGuid();
            catalogInfo.Name = catalogName;
            // The match is exact and case-sensitive against the name without extension.
            if ("masterpartcatalog".Equals(catalogName))
            {
                catalogInfo.Name = "Master " + Resources.MapObjectIdentifier + " Catalog";
            }

            if ("custompartcatalog".Equals(catalogName))
            {
                catalogInfo.Name = "Custom " + Resources.MapObjectIdentifier + " Catalog";
                catalogInfo.Id = ReservedGuids.HandheldPartsCatalog;
            }

            sqlCeCatalogStorage.Update(catalogInfo);
        }
    }
}
