using System;
using SELVEREN.Aspect.Features.Attributes;

namespace SELVEREN.Aspect.Features.Attributes
{
    /// <summary>
    /// A collection of reserved data tag names
    /// </summary>
    public static class ReservedAttributes
    {
        /// <summary>
        /// The label
        /// </summary>
        public const string Label = "Label";

        /// <summary>
        /// The label position
        /// </summary>
        public const string LabelPosition = "Label Position";

        /// <summary>
        /// The coverage
        /// </summary>
        public const string Coverage = "Coverage";

        /// <summary>
        /// The image
        /// </summary>
        public const string Image = "Image";

        /// <summary>
        /// The comments
        /// </summary>
        public const string Comments = "Comments";

        /// <summary>
        /// The part geometry
        /// </summary>
        public const string PartGeometry = "Part Geometry";

        /// <summary>
        /// The get attached label position name.
        /// </summary>
        /// <param name="geometryName">The geometry name.</param>
        /// <returns>
        /// The get attached label position name.
        /// </returns>
        public static string GetAttachedLabelPositionName(string geometryName)
        {
            // For example, "Road" gives "Road_Attached_Label_Position".
            return string.Format("{0}_Attached_Label_Position", geometryName);
        }

        /// <summary>
        /// The is reserved data tag.
        /// </summary>
        /// <param name="name">The name.</param>
        /// <returns>The is reserved data tag.</returns>
        public static bool IsReservedDataTag(string name)
        {
            // The match ignores case, so "label position" counts as reserved; a null name throws
            // NullReferenceException. ToLower uses the current culture.
            return name.ToLower() == Label.ToLower()
                || name.ToLower() == LabelPosition.ToLower()
                || name.ToLower() == Coverage.ToLower()
                || name.ToLower() == Image.ToLower()
                || name.ToLower() == Comments.ToLower()
                || name.ToLower() == PartGeometry.ToLower();
        }
    }
}
