// Stand-in for GDAL's C# bindings (namespace OSGeo.OSR): spatial references and coordinate transformations,
// handing on to GDAL's C API in Debian's libgdal (libgdal32), which uses PROJ's database.
using System;

namespace OSGeo.OSR
{
    public enum AxisMappingStrategy
    {
        OAMS_TRADITIONAL_GIS_ORDER = 0,
        OAMS_AUTHORITY_COMPLIANT = 1,
        OAMS_CUSTOM = 2
    }

    public class SpatialReference : IDisposable
    {
        internal IntPtr Handle { get; private set; }

        public SpatialReference(string wkt) => Handle = Native.OSRNewSpatialReference(Native.Utf8(string.IsNullOrEmpty(wkt) ? null : wkt));

        private SpatialReference(IntPtr handle) => Handle = handle;

        public int ImportFromEPSG(int arg)
        {
            Native.CPLErrorReset();
            int err = Native.OSRImportFromEPSG(Handle, arg);
            if (err != 0) throw Native.Error("unknown EPSG code " + arg);
            return err;
        }

        public int ExportToWkt(out string argout)
        {
            int err = Native.OSRExportToWkt(Handle, out IntPtr wkt);
            argout = Native.FromUtf8(wkt);
            Native.VSIFree(wkt);
            if (err != 0) throw Native.Error("cannot export to WKT");
            return err;
        }

        public int MorphToESRI() => Native.OSRMorphToESRI(Handle);

        public void SetAxisMappingStrategy(AxisMappingStrategy strategy) => Native.OSRSetAxisMappingStrategy(Handle, (int)strategy);

        public SpatialReference Clone() => new SpatialReference(Native.OSRClone(Handle));

        /// <summary>
        /// There is no finalizer here, so a reference that is never disposed is never destroyed.
        /// GDAL's bindings destroy it when it is finalized.
        /// </summary>
        public void Dispose()
        {
            if (Handle != IntPtr.Zero) Native.OSRDestroySpatialReference(Handle);
            Handle = IntPtr.Zero;
        }
    }

    public class CoordinateTransformation : IDisposable
    {
        private IntPtr _handle;

        public CoordinateTransformation(SpatialReference src, SpatialReference dst)
        {
            Native.CPLErrorReset();
            _handle = Native.OCTNewCoordinateTransformation(src.Handle, dst.Handle);
            if (_handle == IntPtr.Zero) throw Native.Error("no transformation between these references");
        }

        public void TransformPoints(int count, double[] x, double[] y, double[] z)
        {
            if (Native.OCTTransform(_handle, count, x, y, z) == 0) throw Native.Error("transformation failed");
        }

        public void Dispose()
        {
            if (_handle != IntPtr.Zero) Native.OCTDestroyCoordinateTransformation(_handle);
            _handle = IntPtr.Zero;
        }
    }
}
