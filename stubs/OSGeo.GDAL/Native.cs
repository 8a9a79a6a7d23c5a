// Stand-in for GDAL's C# bindings: the P/Invoke declarations of GDAL's C API (Debian's libgdal32)
// that the stand-in classes hand on to, with UTF-8 string and string-list marshalling.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;
using OSGeo.GDAL;

namespace OSGeo
{
    internal static class Native
    {
        private const string Lib = "libgdal.so.32";

        // Registration, configuration and errors
        [DllImport(Lib)] internal static extern void GDALAllRegister();
        [DllImport(Lib)] internal static extern void OGRRegisterAll();
        [DllImport(Lib)] internal static extern void CPLSetConfigOption(byte[] key, byte[] value);
        [DllImport(Lib)] internal static extern IntPtr CPLGetLastErrorMsg();
        [DllImport(Lib)] internal static extern void CPLErrorReset();
        [DllImport(Lib)] internal static extern IntPtr CPLSetErrorHandler(IntPtr handler);
        [DllImport(Lib)] internal static extern void VSIFree(IntPtr p);

        // Datasets, bands and drivers
        [DllImport(Lib)] internal static extern IntPtr GDALOpen(byte[] path, int access);
        [DllImport(Lib)] internal static extern IntPtr GDALOpenEx(byte[] path, uint flags, IntPtr allowedDrivers, IntPtr openOptions, IntPtr siblingFiles);
        [DllImport(Lib)] internal static extern void GDALClose(IntPtr ds);
        [DllImport(Lib)] internal static extern IntPtr GDALGetProjectionRef(IntPtr ds);
        [DllImport(Lib)] internal static extern int GDALGetGeoTransform(IntPtr ds, [Out] double[] transform);
        [DllImport(Lib)] internal static extern int GDALGetRasterXSize(IntPtr ds);
        [DllImport(Lib)] internal static extern int GDALGetRasterYSize(IntPtr ds);
        [DllImport(Lib)] internal static extern int GDALGetRasterCount(IntPtr ds);
        [DllImport(Lib)] internal static extern IntPtr GDALGetRasterBand(IntPtr ds, int band);
        [DllImport(Lib)] internal static extern int GDALGetOverviewCount(IntPtr band);
        [DllImport(Lib)] internal static extern int GDALBuildOverviews(IntPtr ds, byte[] resampling, int overviewCount, int[] overviews,
            int bandCount, int[] bands, Gdal.GDALProgressFuncDelegate progress, IntPtr progressData);
        [DllImport(Lib)] internal static extern IntPtr GDALGetDriverByName(byte[] name);
        [DllImport(Lib)] internal static extern IntPtr GDALCreate(IntPtr driver, byte[] name, int xSize, int ySize, int bands, int type, IntPtr options);

        // Vector layers
        [DllImport(Lib)] internal static extern int GDALDatasetGetLayerCount(IntPtr ds);
        [DllImport(Lib)] internal static extern IntPtr GDALDatasetGetLayer(IntPtr ds, int index);
        [DllImport(Lib)] internal static extern IntPtr GDALDatasetGetLayerByName(IntPtr ds, byte[] name);
        [DllImport(Lib)] internal static extern IntPtr GDALDatasetCopyLayer(IntPtr ds, IntPtr srcLayer, byte[] newName, IntPtr options);
        [DllImport(Lib)] internal static extern IntPtr OGR_L_GetName(IntPtr layer);
        [DllImport(Lib)] internal static extern long OGR_L_GetFeatureCount(IntPtr layer, int force);

        // Utilities (gdalbuildvrt, gdal_translate, ogr2ogr as a library)
        [DllImport(Lib)] internal static extern IntPtr GDALBuildVRTOptionsNew(IntPtr argv, IntPtr forBinary);
        [DllImport(Lib)] internal static extern void GDALBuildVRTOptionsFree(IntPtr options);
        [DllImport(Lib)] internal static extern void GDALBuildVRTOptionsSetProgress(IntPtr options, Gdal.GDALProgressFuncDelegate progress, IntPtr data);
        [DllImport(Lib)] internal static extern IntPtr GDALBuildVRT(byte[] dest, int srcCount, IntPtr srcDatasets, IntPtr srcNames, IntPtr options, out int usageError);
        [DllImport(Lib)] internal static extern IntPtr GDALTranslateOptionsNew(IntPtr argv, IntPtr forBinary);
        [DllImport(Lib)] internal static extern void GDALTranslateOptionsFree(IntPtr options);
        [DllImport(Lib)] internal static extern void GDALTranslateOptionsSetProgress(IntPtr options, Gdal.GDALProgressFuncDelegate progress, IntPtr data);
        [DllImport(Lib)] internal static extern IntPtr GDALTranslate(byte[] dest, IntPtr src, IntPtr options, out int usageError);
        [DllImport(Lib)] internal static extern IntPtr GDALVectorTranslateOptionsNew(IntPtr argv, IntPtr forBinary);
        [DllImport(Lib)] internal static extern void GDALVectorTranslateOptionsFree(IntPtr options);
        [DllImport(Lib)] internal static extern void GDALVectorTranslateOptionsSetProgress(IntPtr options, Gdal.GDALProgressFuncDelegate progress, IntPtr data);
        [DllImport(Lib)] internal static extern IntPtr GDALVectorTranslate(byte[] dest, IntPtr dstDataset, int srcCount, IntPtr[] srcDatasets, IntPtr options, out int usageError);

        // Spatial references and transformations
        [DllImport(Lib)] internal static extern IntPtr OSRNewSpatialReference(byte[] wkt);
        [DllImport(Lib)] internal static extern void OSRDestroySpatialReference(IntPtr srs);
        [DllImport(Lib)] internal static extern IntPtr OSRClone(IntPtr srs);
        [DllImport(Lib)] internal static extern int OSRImportFromEPSG(IntPtr srs, int code);
        [DllImport(Lib)] internal static extern int OSRExportToWkt(IntPtr srs, out IntPtr wkt);
        [DllImport(Lib)] internal static extern int OSRMorphToESRI(IntPtr srs);
        [DllImport(Lib)] internal static extern void OSRSetAxisMappingStrategy(IntPtr srs, int strategy);
        [DllImport(Lib)] internal static extern IntPtr OCTNewCoordinateTransformation(IntPtr source, IntPtr target);
        [DllImport(Lib)] internal static extern void OCTDestroyCoordinateTransformation(IntPtr transformation);
        [DllImport(Lib)] internal static extern int OCTTransform(IntPtr transformation, int count, [In, Out] double[] x, [In, Out] double[] y, [In, Out] double[] z);

        [DllImport("libdl.so.2")] private static extern IntPtr dlopen(string file, int mode);
        [DllImport("libdl.so.2")] private static extern IntPtr dlsym(IntPtr handle, string name);

        /// <summary>Keeps GDAL's own messages off stderr: failures reach the caller as exceptions.</summary>
        internal static void QuietErrors()
        {
            IntPtr lib = dlopen(Lib, 2);
            IntPtr quiet = lib == IntPtr.Zero ? IntPtr.Zero : dlsym(lib, "CPLQuietErrorHandler");
            if (quiet != IntPtr.Zero) CPLSetErrorHandler(quiet);
        }

        internal static byte[] Utf8(string text) => text == null ? null : Encoding.UTF8.GetBytes(text + "\0");

        internal static string FromUtf8(IntPtr text)
        {
            if (text == IntPtr.Zero) return null;
            int length = 0;
            while (Marshal.ReadByte(text, length) != 0) length++;
            var bytes = new byte[length];
            Marshal.Copy(text, bytes, 0, length);
            return Encoding.UTF8.GetString(bytes);
        }

        /// <summary>The exception the bindings raise for a failed call, carrying GDAL's last error message.</summary>
        internal static ApplicationException Error(string what)
        {
            string message = FromUtf8(CPLGetLastErrorMsg());
            return new ApplicationException(string.IsNullOrEmpty(message) ? what : message);
        }
    }

    /// <summary>A NULL-terminated char** array in native memory, as GDAL's string lists are.</summary>
    internal sealed class NativeStringList : IDisposable
    {
        private readonly List<IntPtr> _strings = new List<IntPtr>();
        public IntPtr Handle { get; private set; }

        public NativeStringList(string[] items)
        {
            if (items == null) return;
            Handle = Marshal.AllocHGlobal(IntPtr.Size * (items.Length + 1));
            for (int i = 0; i < items.Length; i++)
            {
                byte[] bytes = Native.Utf8(items[i] ?? "");
                IntPtr p = Marshal.AllocHGlobal(bytes.Length);
                Marshal.Copy(bytes, 0, p, bytes.Length);
                _strings.Add(p);
                Marshal.WriteIntPtr(Handle, i * IntPtr.Size, p);
            }
            Marshal.WriteIntPtr(Handle, items.Length * IntPtr.Size, IntPtr.Zero);
        }

        public void Dispose()
        {
            foreach (IntPtr p in _strings) Marshal.FreeHGlobal(p);
            _strings.Clear();
            if (Handle != IntPtr.Zero) Marshal.FreeHGlobal(Handle);
            Handle = IntPtr.Zero;
        }
    }
}
