namespace ESRI.ArcGIS.Mobile
{
    using System;
    using System.Runtime.InteropServices;

    using ESRI.ArcGIS.Mobile.Geometries;

    /// <summary>
    /// Entry points of the native street map (SDC) dataset, its locators and location search,
    /// which the street map classes call and nothing declares.
    /// </summary>
    internal static partial class NativeMethods
    {
        [StructLayout(LayoutKind.Sequential)]
        internal struct SdcPoint
        {
            public double X;
            public double Y;
        }

        [StructLayout(LayoutKind.Sequential)]
        internal struct SdcScreenRect
        {
            public int Left;
            public int Top;
            public int Right;
            public int Bottom;
        }

        private static string ToStringUni(IntPtr value)
        {
            return value == IntPtr.Zero ? null : Marshal.PtrToStringUni(value);
        }

        internal static class SdcDataSet
        {
            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcDataSet_OpenDataset", CharSet = CharSet.Unicode)]
            internal static extern IntPtr OpenDataset([MarshalAs(UnmanagedType.LPWStr)] string path, Guid key);

            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcDataSet_CloseDataset")]
            internal static extern void CloseDataset(IntPtr dataset);

            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcDataSet_GetProjectionString")]
            private static extern IntPtr GetProjectionStringIntPtr(IntPtr dataset);

            internal static string GetProjectionString(IntPtr dataset)
            {
                return ToStringUni(GetProjectionStringIntPtr(dataset));
            }

            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcDataSet_QueryFullExtent")]
            private static extern void QueryFullExtent(IntPtr dataset, [In, Out] Envelope extent);

            internal static Envelope GetFullExtent(IntPtr dataset)
            {
                Envelope extent = new Envelope();
                QueryFullExtent(dataset, extent);
                return extent;
            }

            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcDataSet_DrawMap")]
            internal static extern void DrawMap(IntPtr dataset, IntPtr hdc, ref SdcScreenRect screenRect, ref SdcPoint mapCenter, double rotation, double resolution, IntPtr cancelReference);
        }

        internal static class LocationSearch
        {
            [DllImport(c_mobileCoreDllName, EntryPoint = "LocationSearch_FindLocation")]
            internal static extern IntPtr FindLocation(IntPtr locationSearch, ref SdcPoint point, double searchRadiusInMeters);
        }

        internal static class SdcLocation
        {
            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocation_GetLabel")]
            private static extern IntPtr GetLabelIntPtr(IntPtr location);

            internal static string GetLabel(IntPtr location)
            {
                return ToStringUni(GetLabelIntPtr(location));
            }

            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocation_QueryCoordinate")]
            private static extern void QueryCoordinate(IntPtr location, ref SdcPoint point);

            internal static Coordinate GetCoordinate(IntPtr location)
            {
                SdcPoint point = new SdcPoint();
                QueryCoordinate(location, ref point);
                return new Coordinate(point.X, point.Y);
            }

            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocation_Release")]
            internal static extern void Release(IntPtr location);
        }

        internal static class SdcLocatorCollection
        {
            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocatorCollection_GetCount")]
            internal static extern int GetCount(IntPtr collection);

            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocatorCollection_GetIndex")]
            internal static extern IntPtr GetIndex(IntPtr collection, int index);

            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocatorCollection_Release")]
            internal static extern void Release(IntPtr collection);
        }

        internal static class SdcLocator
        {
            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocator_GetName")]
            private static extern IntPtr GetNameIntPtr(IntPtr locator);

            internal static string GetName(IntPtr locator)
            {
                return ToStringUni(GetNameIntPtr(locator));
            }

            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocator_GetFilterCount")]
            internal static extern int GetFilterCount(IntPtr locator);

            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocator_GetFilter")]
            internal static extern IntPtr GetFilter(IntPtr locator, int index);

            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocator_Reset")]
            internal static extern void Reset(IntPtr locator);

            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocator_Release")]
            internal static extern void Release(IntPtr locator);
        }

        internal static class SdcLocatorFilter
        {
            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocatorFilter_GetName")]
            private static extern IntPtr GetNameIntPtr(IntPtr filter);

            internal static string GetName(IntPtr filter)
            {
                return ToStringUni(GetNameIntPtr(filter));
            }

            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocatorFilter_GetAvailableCharacters")]
            private static extern IntPtr GetAvailableCharactersIntPtr(IntPtr filter);

            internal static string GetAvailableCharacters(IntPtr filter)
            {
                return ToStringUni(GetAvailableCharactersIntPtr(filter)) ?? string.Empty;
            }

            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocatorFilter_CurrentInput")]
            private static extern IntPtr CurrentInputIntPtr(IntPtr filter);

            internal static string CurrentInput(IntPtr filter)
            {
                return ToStringUni(CurrentInputIntPtr(filter));
            }

            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocatorFilter_AppendString", CharSet = CharSet.Unicode)]
            [return: MarshalAs(UnmanagedType.U1)]
            internal static extern bool AppendString(IntPtr filter, [MarshalAs(UnmanagedType.LPWStr)] string value);

            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocatorFilter_IsCharacterAvailable", CharSet = CharSet.Unicode)]
            [return: MarshalAs(UnmanagedType.U1)]
            internal static extern bool IsCharacterAvailable(IntPtr filter, char value);

            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocatorFilter_RemoveAllCharacters")]
            internal static extern void RemoveAllCharacters(IntPtr filter);

            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocatorFilter_RemoveLastCharacter")]
            internal static extern void RemoveLastCharacter(IntPtr filter);

            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocatorFilter_GetResultType")]
            internal static extern int GetResultType(IntPtr filter);

            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocatorFilter_GetResultBrowser")]
            internal static extern IntPtr GetResultBrowser(IntPtr filter);

            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocatorFilter_Release")]
            internal static extern void Release(IntPtr filter);
        }

        internal static class SdcLocatorResultBrowser
        {
            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocatorResultBrowser_GoTop")]
            [return: MarshalAs(UnmanagedType.U1)]
            internal static extern bool GoTop(IntPtr browser);

            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocatorResultBrowser_IsEOF")]
            [return: MarshalAs(UnmanagedType.U1)]
            internal static extern bool IsEOF(IntPtr browser);

            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocatorResultBrowser_GetNext")]
            internal static extern IntPtr GetNext(IntPtr browser);

            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocatorResultBrowser_Release")]
            internal static extern void Release(IntPtr browser);
        }

        internal static class SdcLocatorResult
        {
            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocatorResult_GetResultString")]
            private static extern IntPtr GetResultStringIntPtr(IntPtr result);

            internal static string GetResultString(IntPtr result)
            {
                return ToStringUni(GetResultStringIntPtr(result));
            }

            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocatorResult_GoTop")]
            [return: MarshalAs(UnmanagedType.U1)]
            internal static extern bool GoTop(IntPtr result);

            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocatorResult_IsEOF")]
            [return: MarshalAs(UnmanagedType.U1)]
            internal static extern bool IsEOF(IntPtr result);

            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocatorResult_GetNext")]
            internal static extern IntPtr GetNext(IntPtr result);

            [DllImport(c_mobileCoreDllName, EntryPoint = "SdcLocatorResult_Release")]
            internal static extern void Release(IntPtr result);
        }
    }
}
