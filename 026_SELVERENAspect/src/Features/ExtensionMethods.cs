/*
 * Extension helpers for features and their attributes, lists of strings, string lengths and icon
 * sizes. The GetNew methods make copies that are not tied to any stored key; the string helpers
 * compare values after lowercasing them; ConvertIconSize gives the pixel edge length for an
 * IconSize.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Symbology;

namespace SELVEREN.Aspect.Features
{
    public static class ExtensionMethods
    {
        public static SpatialFeature GetNew(this SpatialFeature part)
        {
            // The copy has the same feature type and Key.Empty but no attribute values.
            return new SpatialFeature(part.FeatureType, Key.Empty, null);
        }
        public static FeatureAttribute GetNew(this FeatureAttribute attribute)
        {
            FeatureAttribute newAttribute = DataTagFactory.CreateDataTag(attribute.DataType, attribute.Name, attribute.AttributeType);
            // PartKey is cleared so the copy is not linked to the source attribute's part.
            newAttribute.PartKey = Key.Empty;
            newAttribute.AttributeType = attribute.AttributeType;
            newAttribute.SetValue(attribute.GetValue(), false);
            return newAttribute;
        }
        public static bool CaseInsensativeContains(this IEnumerable<string> list, string compareValue)
        {
            if (list == null || string.IsNullOrEmpty(compareValue))
                return false;
            // Both sides are lowercased, so "Pipe" matches "PIPE"; a null list or an empty compare
            // value gives false.
            return list.Any(value => value.ToLower().Equals(compareValue.ToLower()));
        }


        public static IList<string> CaseInsensativeFilter(this IEnumerable<string> list)
        {
            List<string> filteredList = new List<string>();
            foreach (string activeValue in list)
            {
               // Keeps the first spelling seen: ["Pipe", "PIPE", "Valve"] becomes ["Pipe",
               // "Valve"].
               if (!CaseInsensativeContains(filteredList, activeValue))
                   filteredList.Add(activeValue);
            }
            return filteredList;
        }

        public static string TrimToSafeLength(this string value)
        {
            // Strings of up to 50 characters are returned as they are; a 60-character string keeps
            // only its first 50.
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
                default:
                    // Any IconSize not listed above gives 16.
                    return 16;
            }
        }
    }
}
