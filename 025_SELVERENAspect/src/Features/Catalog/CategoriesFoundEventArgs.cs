/*
 * Event data holding a list of category names and a part type name. Both are set once in the
 * constructor and are read-only afterwards.
 */
using System;
using System.Collections.Generic;

namespace SELVEREN.Aspect.Features.Catalog
{
    public class CategoriesFoundEventArgs: EventArgs
    {
        public CategoriesFoundEventArgs(IList<string> categories, string partTypeName)
        {
            this.Categories = categories;
            this.PartTypeName = partTypeName;
        }

        public IList<string> Categories { get; private set; }

        public string PartTypeName { get; private set; }
    }
}
