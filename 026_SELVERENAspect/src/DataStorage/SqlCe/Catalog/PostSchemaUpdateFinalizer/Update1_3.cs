/*
 * Runs after a catalog database reaches schema 1.3. It gives the stored catalog info a fresh id
 * and a name taken from the database file name, then writes it back through Update.
 */
namespace SELVEREN.Aspect.DataStorage.SqlCe.Catalog.PostSchemaUpdateFinalizer {
    using System;
    using System.Data.SqlServerCe;
    using System.IO;
    using Features.Catalog;
    using SELVEREN.Common.Data;
    using SELVEREN.Common.Data.Schema;
    using Properties;

    public class Update1_3 : IPostSchemaUpdateFinalizer {
        public void FinalizeSchemaUpdate(Database database) {
            SqlCeCatalogStorage sqlCeDatabase = database as SqlCeCatalogStorage;
            if(sqlCeDatabase == null) {
                throw new ArgumentException("The database was not a catalog database.", "sqlCeDatabase");
            }

            var fileName = Path.GetFileNameWithoutExtension(sqlCeDatabase.FileName);
            CatalogInfo catalogInfo = sqlCeDatabase.GetCatalogInfo();
            catalogInfo.Id = Guid.NewGuid();
            catalogInfo.Name = fileName;
            // Matching is case-sensitive and uses the file name without its extension. The custom
            // catalog also replaces the fresh guid with a reserved one, so every custom catalog
            // gets the same id.
            if ("masterpartcatalog".Equals(fileName)) {
                catalogInfo.Name = "Master " + Resources.MapObjectIdentifier + " Catalog";
            }

            if("custompartcatalog".Equals(fileName)) {
                catalogInfo.Name = "Custom " + Resources.MapObjectIdentifier + " Catalog";
                catalogInfo.Id = ReservedGuids.HandheldPartsCatalog;
            }
            sqlCeDatabase.Update(catalogInfo);
        }
    }
}
