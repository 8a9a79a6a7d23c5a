using System;
using System.Collections.Generic;

namespace SELVEREN.Aspect.Mobile
{
    /// <summary>
    /// Represents a type of Part/Feature that can be selected.  Contains icons, count, and labels.
    /// </summary>
    public class PartTypeSelectorItem
    {
        /// <summary>
        /// Initializes a new instance of the PartTypeSelectorItem class.
        /// </summary>
        /// <param name="iconIndex">The icon index of this item.</param>
        /// <param name="partCount">The number of Parts of this Part Type.</param>
        /// <param name="partDescriptions">The list of descriptions to display below the item.</param>
        public PartTypeSelectorItem(int iconIndex, int partCount, IList<string> partDescriptions)
        {
            IconIndex = iconIndex;
            PartCount = partCount;
            // A null description list is replaced by an empty list, so PartDescriptions is never
            // null.
            PartDescriptions = partDescriptions ?? new List<string>();
        }

        /// <summary>
        /// Gets the icon index of this item.
        /// </summary>
        public int IconIndex { get; private set; }

        /// <summary>
        /// Gets the number of Parts of this Part Type.
        /// </summary>
        public int PartCount { get; private set; }

        /// <summary>
        /// Gets the list of descriptions to display below the item.
        /// </summary>
        /// <remarks>Typically consist of the Catalog Name on the first line and the Catalog Type on the second.</remarks>
        public IList<string> PartDescriptions { get; private set; }
    }
}
