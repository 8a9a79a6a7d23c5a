/*
 * Event data pairing a list of category names with the part type name they were found for. The
 * constructor sets both, and the properties cannot be reassigned from outside the class.
 */
using System;
using System.Collections.Generic;

namespace SELVEREN.Aspect.Features.Catalog
{
    public class CategoriesFoundEventArgs : EventArgs
    {
        public CategoriesFoundEventArgs(IList<string> categories, string partTypeName)
        {
            Categories = categories;
            PartTypeName = partTypeName;
        }

        #region Public Properties

        public IList<string> Categories { get; private set; }

        public string PartTypeName { get; private set; }

        #endregion
    }
}
