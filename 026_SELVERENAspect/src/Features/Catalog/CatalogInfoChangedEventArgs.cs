/*
 * Carries the changed catalog info to event handlers; only the constructor sets it.
 */
using System;

namespace SELVEREN.Aspect.Features.Catalog {
    public class CatalogInfoChangedEventArgs : EventArgs {
        public CatalogInfoChangedEventArgs(CatalogInfo catalogInfo) {
            CatalogInfo = catalogInfo;
        }

        public CatalogInfo CatalogInfo {
            get; private set;
        }
    }
}
