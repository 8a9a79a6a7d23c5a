// Stand-in for GDAL's C# bindings (namespace OSGeo.GDAL): the members the project calls, each handing on
// to GDAL's C API in Debian's libgdal (libgdal32).
using System;
using System.Runtime.InteropServices;

namespace OSGeo.GDAL
{
    public enum Access
    {
        GA_ReadOnly = 0,
        GA_Update = 1
    }

    /// <summary>GDAL_OF_* open flags of GDALOpenEx.</summary>
    public static class GdalConst
    {
        public const int OF_UPDATE = 0x01;
        public const int OF_VECTOR = 0x04;
    }

    public static class Gdal
    {
        /// <summary>GDALProgressFunc: return 1 to go on, 0 to stop.</summary>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate int GDALProgressFuncDelegate(double Complete, IntPtr Message, IntPtr Data);

        public static void AllRegister() => Native.GDALAllRegister();

        public static void SetConfigOption(string key, string value) =>
            Native.CPLSetConfigOption(Native.Utf8(key), Native.Utf8(value));

        public static Dataset Open(string utf8_path, Access eAccess)
        {
            Native.CPLErrorReset();
            IntPtr handle = Native.GDALOpen(Native.Utf8(utf8_path), (int)eAccess);
            if (handle == IntPtr.Zero) throw Native.Error("cannot open " + utf8_path);
            return new Dataset(handle);
        }

        /// <summary>GDALOpenEx: flags as GDAL's GDAL_OF_* bits (0 read-only, 1 update, any kind of dataset).</summary>
        public static Dataset OpenEx(string utf8_path, uint nOpenFlags, string[] allowed_drivers, string[] open_options,
            string[] sibling_files)
        {
            Native.CPLErrorReset();
            using (var drivers = new NativeStringList(allowed_drivers))
            using (var options = new NativeStringList(open_options))
            using (var siblings = new NativeStringList(sibling_files))
            {
                IntPtr handle = Native.GDALOpenEx(Native.Utf8(utf8_path), nOpenFlags, drivers.Handle, options.Handle, siblings.Handle);
                if (handle == IntPtr.Zero) throw Native.Error("cannot open " + utf8_path);
                return new Dataset(handle);
            }
        }

        public static Dataset BuildVRT(string dest, string[] source_filenames, GDALBuildVRTOptions options,
            GDALProgressFuncDelegate callback, string callback_data)
        {
            Native.CPLErrorReset();
            // The callback_data argument is ignored here: the progress function always receives a
            // null Data pointer, whereas GDAL's bindings pass callback_data on to it.
            Native.GDALBuildVRTOptionsSetProgress(options.Handle, callback, IntPtr.Zero);
            using (var names = new NativeStringList(source_filenames))
            {
                IntPtr handle = Native.GDALBuildVRT(Native.Utf8(dest), source_filenames.Length, IntPtr.Zero, names.Handle,
                    options.Handle, out _);
                GC.KeepAlive(callback);
                if (handle == IntPtr.Zero) throw Native.Error("BuildVRT failed");
                return new Dataset(handle);
            }
        }

        public static Dataset wrapper_GDALTranslate(string dest, Dataset dataset, GDALTranslateOptions translateOptions,
            GDALProgressFuncDelegate callback, string callback_data)
        {
            Native.CPLErrorReset();
            // As in BuildVRT, callback_data is dropped, so the progress function's Data pointer is
            // always null.
            Native.GDALTranslateOptionsSetProgress(translateOptions.Handle, callback, IntPtr.Zero);
            IntPtr handle = Native.GDALTranslate(Native.Utf8(dest), dataset.Handle, translateOptions.Handle, out _);
            GC.KeepAlive(callback);
            if (handle == IntPtr.Zero) throw Native.Error("Translate failed");
            return new Dataset(handle);
        }

        /// <summary>GDALVectorTranslate into an open destination dataset; 1 on success.</summary>
        public static int wrapper_GDALVectorTranslateDestDS(Dataset dstDS, Dataset srcDS, GDALVectorTranslateOptions options,
            GDALProgressFuncDelegate callback, string callback_data)
        {
            Native.CPLErrorReset();
            // callback_data is dropped here too, and Data reaches the progress function as null.
            Native.GDALVectorTranslateOptionsSetProgress(options.Handle, callback, IntPtr.Zero);
            IntPtr handle = Native.GDALVectorTranslate(null, dstDS.Handle, 1, new[] { srcDS.Handle }, options.Handle, out _);
            GC.KeepAlive(callback);
            if (handle == IntPtr.Zero) throw Native.Error("VectorTranslate failed");
            return 1;
        }
    }

    public class Dataset : IDisposable
    {
        internal IntPtr Handle { get; private set; }

        internal Dataset(IntPtr handle) => Handle = handle;

        public int RasterXSize => Native.GDALGetRasterXSize(Handle);
        public int RasterYSize => Native.GDALGetRasterYSize(Handle);
        public int RasterCount => Native.GDALGetRasterCount(Handle);

        public string GetProjection() => Native.FromUtf8(Native.GDALGetProjectionRef(Handle)) ?? "";

        public void GetGeoTransform(double[] argout)
        {
            var transform = new double[6];
            Native.GDALGetGeoTransform(Handle, transform);
            Array.Copy(transform, argout, 6);
        }

        public Band GetRasterBand(int nBand)
        {
            IntPtr band = Native.GDALGetRasterBand(Handle, nBand);
            if (band == IntPtr.Zero) throw Native.Error("no band " + nBand);
            return new Band(band, this);
        }

        public int BuildOverviews(string resampling, int[] overviewlist, Gdal.GDALProgressFuncDelegate callback, string callback_data)
        {
            Native.CPLErrorReset();
            int err = Native.GDALBuildOverviews(Handle, Native.Utf8(resampling), overviewlist.Length, overviewlist, 0, null,
                callback, IntPtr.Zero);
            GC.KeepAlive(callback);
            if (err >= 3) throw Native.Error("BuildOverviews failed");
            return err;
        }

        /// <summary>
        /// Dispose is the only place this stub closes the handle, because its Dataset has no
        /// finalizer. The bindings' Dataset, by contrast, also closes an undisposed handle when it
        /// is garbage-collected.
        /// </summary>
        public void Dispose()
        {
            if (Handle != IntPtr.Zero) Native.GDALClose(Handle);
            Handle = IntPtr.Zero;
        }
    }

    public class Band
    {
        private readonly IntPtr _handle;
        private readonly Dataset _owner;

        internal Band(IntPtr handle, Dataset owner)
        {
            _handle = handle;
            _owner = owner;
        }

        public int GetOverviewCount() => Native.GDALGetOverviewCount(_handle);
    }

    /// <summary>Options of one of GDAL's utilities, given as its command-line arguments, parsed by GDAL.</summary>
    public abstract class GDALUtilityOptions : IDisposable
    {
        private readonly Action<IntPtr> _free;
        internal IntPtr Handle { get; private set; }

        internal GDALUtilityOptions(string[] options, Func<IntPtr, IntPtr, IntPtr> create, Action<IntPtr> free)
        {
            _free = free;
            using (var argv = new NativeStringList(options)) Handle = create(argv.Handle, IntPtr.Zero);
            if (Handle == IntPtr.Zero) throw Native.Error("invalid options: " + string.Join(" ", options ?? new string[0]));
        }

        ~GDALUtilityOptions() => Dispose();

        public void Dispose()
        {
            if (Handle != IntPtr.Zero) _free(Handle);
            Handle = IntPtr.Zero;
        }
    }

    /// <summary>Options of gdalbuildvrt.</summary>
    public class GDALBuildVRTOptions : GDALUtilityOptions
    {
        public GDALBuildVRTOptions(string[] options)
            : base(options, Native.GDALBuildVRTOptionsNew, Native.GDALBuildVRTOptionsFree) { }
    }

    /// <summary>Options of gdal_translate.</summary>
    public class GDALTranslateOptions : GDALUtilityOptions
    {
        public GDALTranslateOptions(string[] options)
            : base(options, Native.GDALTranslateOptionsNew, Native.GDALTranslateOptionsFree) { }
    }

    /// <summary>Options of ogr2ogr.</summary>
    public class GDALVectorTranslateOptions : GDALUtilityOptions
    {
        public GDALVectorTranslateOptions(string[] options)
            : base(options, Native.GDALVectorTranslateOptionsNew, Native.GDALVectorTranslateOptionsFree) { }
    }
}
