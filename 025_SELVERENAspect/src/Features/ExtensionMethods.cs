/*
 * Small helpers for features, strings and icons. They make detached copies of a part or an
 * attribute with an empty key and the same type, and compare or de-duplicate strings without
 * regard to case. They also cap strings at 50 characters, turn an icon size into pixels, and
 * replace characters that are not allowed in file paths or names.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Symbology;

namespace SELVEREN.Aspect.Features
{
    public static class ExtensionMethods
    {
        public static SpatialFeature GetNew(this SpatialFeature part)
        {
            // The copy has only the feature type; its key is Key.Empty and the third argument is
            // null.
            return new SpatialFeature(part.FeatureType, Key.Empty, null);
        }

        public static FeatureAttribute GetNew(this FeatureAttribute attribute)
        {
            FeatureAttribute output = DataTagFactory.CreateDataTag(
                attribute.DataType, attribute.Name, attribute.AttributeType);

            output.PartKey = Key.Empty;
            output.AttributeType = attribute.AttributeType;
            // The copy keeps the data type, name, attribute type and value, but its PartKey is
            // Key.Empty.
            output.SetValue(attribute.GetValue(), false);

            return output;
        }

        public static bool CaseInsensativeContains(this IEnumerable<string> list, string compareValue)
        {
            // A null list or an empty compare value gives false.
            if (list == null || String.IsNullOrEmpty(compareValue))
                return false;

            return list.Any(value => value.ToLower().Equals(compareValue.ToLower()));
        }

        /// <summary>
        /// Keeps the first spelling of each case-insensitive duplicate, in input order. An empty
        /// string is never reported as contained, so every empty item is kept.
        /// </summary>
        public static IList<string> CaseInsensativeFilter(this IEnumerable<string> list)
        {
            var returnList = new List<string>();
            foreach (var item in list)
            {
                if (!returnList.CaseInsensativeContains(item))
                {
                    returnList.Add(item);
                }
            }
            return returnList;
        }

        public static string TrimToSafeLength(this string value)
        {
            // A null string throws here.
            if (value.Length <= 50)
                return value;

            return value.Substring(0, 50);
        }

        public static int ConvertIconSize(this IconSize value)
        {
            switch (value)
            {
                case IconSize.Size10X10:
                    return 10;
                case IconSize.Size16X16:
                    return 16;
                case IconSize.Size24X24:
                    return 24;
                case IconSize.Size48X48:
                    return 48;
            }
            // QVGA, VGA and any other size fall back to 16.
            return 16;
        }

        public static string ToFileSafeString(this string name, char replacement)
        {
            StringBuilder builder = new StringBuilder();
            // On Windows, "a/b:c" becomes "a_b_c" with the default '_' replacement.
            foreach (char c in name)
            {
                if (Path.GetInvalidPathChars().Contains(c))
                {
                    builder.Append(replacement);
                    continue;
                }
                if (Path.GetInvalidFileNameChars().Contains(c))
                {
                    builder.Append(replacement);
                    continue;
                }
                builder.Append(c);
            }
            return builder.ToString();
        }

        public static string ToFileSafeString(this string name)
        {
            return ToFileSafeString(name, '_');
        }
    }
}
