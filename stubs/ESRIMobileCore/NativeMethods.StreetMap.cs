// Stand-in for ESRIMobileCore.dll (the native map renderer and cache engine of ESRI.ArcGIS.Mobile):
// the street map (SDC) dataset calls, plain. The dataset format and its street network cannot be
// read here: a dataset file that exists opens, in geographic coordinates (WGS 84) over the whole
// world, draws nothing, finds no location and has no locators.
using System;
using System.IO;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace ESRI.ArcGIS.Mobile
{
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

        private sealed class SdcDataset
        {
            internal string Path;
        }

        internal static class SdcDataSet
        {
            internal static IntPtr OpenDataset(string path, Guid key)
            {
                return File.Exists(path) ? CoreHandles.New(new SdcDataset { Path = path }) : IntPtr.Zero;
            }

            internal static void CloseDataset(IntPtr dataset)
            {
                CoreHandles.Release(dataset);
            }

            internal static string GetProjectionString(IntPtr dataset)
            {
                CoreHandles.Of<SdcDataset>(dataset);
                using (SpatialReference wgs84 = SpatialReference.Create(4326))
                {
                    return wgs84.CoordinateSystemString;
                }
            }

            internal static Envelope GetFullExtent(IntPtr dataset)
            {
                CoreHandles.Of<SdcDataset>(dataset);
                return new Envelope(-180, -90, 180, 90);
            }

            internal static void DrawMap(IntPtr dataset, IntPtr hdc, ref SdcScreenRect screenRect, ref SdcPoint mapCenter, double rotation, double resolution, IntPtr cancelReference)
            {
            }
        }

        internal static IntPtr GetLocationSearchForMap(IntPtr streetMapNativeHandle)
        {
            return CoreHandles.New(CoreHandles.Of<SdcDataset>(streetMapNativeHandle));
        }

        internal static IntPtr GetLocatorsForMap(IntPtr streetMapNativeHandle)
        {
            return CoreHandles.New(CoreHandles.Of<SdcDataset>(streetMapNativeHandle));
        }

        internal static class LocationSearch
        {
            internal static IntPtr FindLocation(IntPtr locationSearch, ref SdcPoint point, double searchRadiusInMeters)
            {
                return IntPtr.Zero;
            }
        }

        internal static class SdcLocation
        {
            internal static string GetLabel(IntPtr location)
            {
                return null;
            }

            internal static Coordinate GetCoordinate(IntPtr location)
            {
                return new Coordinate();
            }

            internal static void Release(IntPtr location)
            {
                CoreHandles.Release(location);
            }
        }

        internal static class SdcLocatorCollection
        {
            internal static int GetCount(IntPtr collection)
            {
                return 0;
            }

            internal static IntPtr GetIndex(IntPtr collection, int index)
            {
                throw new ArgumentOutOfRangeException("index");
            }

            internal static void Release(IntPtr collection)
            {
                CoreHandles.Release(collection);
            }
        }

        internal static class SdcLocator
        {
            internal static string GetName(IntPtr locator)
            {
                return null;
            }

            internal static int GetFilterCount(IntPtr locator)
            {
                return 0;
            }

            internal static IntPtr GetFilter(IntPtr locator, int index)
            {
                throw new ArgumentOutOfRangeException("index");
            }

            internal static void Reset(IntPtr locator)
            {
            }

            internal static void Release(IntPtr locator)
            {
                CoreHandles.Release(locator);
            }
        }

        internal static class SdcLocatorFilter
        {
            internal static string GetName(IntPtr filter)
            {
                return null;
            }

            internal static string GetAvailableCharacters(IntPtr filter)
            {
                return string.Empty;
            }

            internal static string CurrentInput(IntPtr filter)
            {
                return string.Empty;
            }

            internal static bool AppendString(IntPtr filter, string value)
            {
                return false;
            }

            internal static bool IsCharacterAvailable(IntPtr filter, char value)
            {
                return false;
            }

            internal static void RemoveAllCharacters(IntPtr filter)
            {
            }

            internal static void RemoveLastCharacter(IntPtr filter)
            {
            }

            internal static int GetResultType(IntPtr filter)
            {
                return 0;
            }

            internal static IntPtr GetResultBrowser(IntPtr filter)
            {
                return IntPtr.Zero;
            }

            internal static void Release(IntPtr filter)
            {
                CoreHandles.Release(filter);
            }
        }

        internal static class SdcLocatorResultBrowser
        {
            internal static bool GoTop(IntPtr browser)
            {
                return false;
            }

            internal static bool IsEOF(IntPtr browser)
            {
                return true;
            }

            internal static IntPtr GetNext(IntPtr browser)
            {
                return IntPtr.Zero;
            }

            internal static void Release(IntPtr browser)
            {
                CoreHandles.Release(browser);
            }
        }

        internal static class SdcLocatorResult
        {
            internal static string GetResultString(IntPtr result)
            {
                return null;
            }

            internal static bool GoTop(IntPtr result)
            {
                return false;
            }

            internal static bool IsEOF(IntPtr result)
            {
                return true;
            }

            internal static IntPtr GetNext(IntPtr result)
            {
                return IntPtr.Zero;
            }

            internal static void Release(IntPtr result)
            {
                CoreHandles.Release(result);
            }
        }
    }
}
