/*
 * Extension helpers used by the view models for removing items from collections, matching strings
 * without case, capping string length and turning an IconSize into a numeric size.
 */
using System;
using System.Collections.ObjectModel;
using System.Collections.Generic;
using System.Linq;
using SELVEREN.Aspect.Symbology;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public static class ExtensionMethod
    {
        #region Collection Methods

        /// <summary>
        /// Removes the items that match one at a time, so a collection that reports its changes
        /// reports each removal.
        /// </summary>
        public static int RemoveAll<T>(this Collection<T> collection, Predicate<T> match)
        {
            var removed = 0;
            // Walking from the end keeps indices still to be visited stable. With items [a, b, a]
            // and a match on a, index 2 is removed first, then index 0, and the method returns 2.
            for (var i = collection.Count - 1; i >= 0; i--)
            {
                if (match(collection[i]))
                {
                    collection.RemoveAt(i);
                    removed++;
                }
            }

            return removed;
        }

        #endregion

        #region String Methods

        public static bool CaseInsensativeContains(this IEnumerable<string> list, string compareValue)
        {
            // A null list or a null or empty search value gives false without enumerating.
            if (list == null || string.IsNullOrEmpty(compareValue))
            {
                return false;
            }

            // Both sides are lowered before comparing, so "Layer" matches "LAYER".
            return list.Any(value => value.ToLower().Equals(compareValue.ToLower()));
        }

        public static string TrimToSafeLength(this string value)
        {
            // Strings longer than 50 characters are cut to their first 50 before trimming, so
            // leading spaces count toward the 50 and the result never exceeds 50 characters.
            if (value.Length <= 50)
            {
                return value.Trim();
            }

            return value.Substring(0, 50).Trim();
        }

        #endregion String Methods

        public static int ParseIconSize(this IconSize value)
        {
            // Tiny, Small, Medium and Large map to 10, 16, 24 and 48. Any other value falls back
            // to 16, the same as Small.
            switch (value)
            {
                case IconSize.Tiny:
                    return 10;
                case IconSize.Small:
                    return 16;
                case IconSize.Medium:
                    return 24;
                case IconSize.Large:
                    return 48;
                default:
                    return 16;
            }
        }
    }
}
