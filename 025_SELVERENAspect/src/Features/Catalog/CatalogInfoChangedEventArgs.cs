/*
 * Event data carrying the CatalogInfo passed at construction; code outside the class cannot
 * replace it.
 */
using System;

namespace SELVEREN.Aspect.Features.Catalog
{
    public class CatalogInfoChangedEventArgs : EventArgs
    {
        public CatalogInfoChangedEventArgs(CatalogInfo catalogInfo)
        {
            CatalogInfo = catalogInfo;
        }

        public CatalogInfo CatalogInfo { get; private set; }
    }
}
