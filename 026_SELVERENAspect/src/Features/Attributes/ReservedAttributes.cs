using System;

using SELVEREN.Aspect.DataStorage;

namespace SELVEREN.Aspect.Features.Attributes
{
    /// <summary>
    /// This class extends the Attributes class and includes any attributes that are reserved for system
    /// or static use.
    /// </summary>
    public static class ReservedAttributes
    {
        /// <summary>
        /// The name for the part label attribute.
        /// </summary>
        public const string Label = "Label";

        /// <summary>
        /// The name for the part label position attribute.
        /// </summary>
        public const string LabelPosition = "Label Position";

        /// <summary>
        /// The name for the part coverage attribute.
        /// </summary>
        public const string Coverage = "Coverage";

        /// <summary>
        /// The name for the part images attribute.
        /// </summary>
        public const string Image = "Image";

        /// <summary>
        /// The name for the additional comments attribute
        /// </summary>
        public const string Comments = "Comments";

        /// <summary>
        /// The name of the default geometry attribute for a
        /// built-in non-configurable part type for versions prior to 1.4.0
        /// </summary>
        public const string PartGeometry = "Part Geometry";

        /// <summary>
        /// Gets the attached label position name for the specified feature geometry
        /// part name.
        /// </summary>
        /// <param name="geometryName">The geometry name for a FeatureGeometry of a part</param>
        /// <returns>The name of the attached label position attribute.</returns>
        public static string GetAttachedLabelPositionName(string geometryName)
        {
            // E.g. "Line" gives "Line_Attached_Label_Position". These names are not covered by
            // IsReservedDataTag.
            return string.Format("{0}_Attached_Label_Position", geometryName);
        }

        /// <summary>
        /// Determines whether the specified name is a reserved data tag.
        /// </summary>
        /// <param name="name">The name.</param>
        /// <returns>True if the name is reserved, otherwise false.</returns>
        public static bool IsReservedDataTag(string name)
        {
            // The comparison ignores case through culture-sensitive ToLower, so "label" and
            // "LABEL" both count as reserved. A null name throws NullReferenceException.
            return name.ToLower() == Label.ToLower()
                   || name.ToLower() == LabelPosition.ToLower()
                   || name.ToLower() == Coverage.ToLower() || name.ToLower() == Image.ToLower()
                   || name.ToLower() == Comments.ToLower()
                   || name.ToLower() == PartGeometry.ToLower();
        }
    }
}
