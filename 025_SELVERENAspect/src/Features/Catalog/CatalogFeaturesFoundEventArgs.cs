/*
 * Event data that carries the keys of the parts found and, for each entry, a read-only set of
 * catalog attribute values; both collections are stored as passed, with no copy and no null check.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using SELVEREN.Aspect.DataStorage;

namespace SELVEREN.Aspect.Features.Catalog {
    public class CatalogFeaturesFoundEventArgs : EventArgs {
        public CatalogFeaturesFoundEventArgs(ReadOnlyCollection<Key> partsList, IList<ReadOnlyCollection<CatalogAttributeValue>> categoryValues) {
            Parts = partsList;
            CategoryValues = categoryValues;
        }

        public ReadOnlyCollection<Key> Parts { get; private set; }
        public IList<ReadOnlyCollection<CatalogAttributeValue>> CategoryValues { get; private set; }
    }
}
