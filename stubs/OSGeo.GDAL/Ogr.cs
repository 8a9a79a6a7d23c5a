// Stand-in for GDAL's C# bindings (namespace OSGeo.OGR): vector data sources, drivers and layers, handing on
// to GDAL's C API in Debian's libgdal (libgdal32).
using System;
using OSGeo.GDAL;

namespace OSGeo.OGR
{
    public static partial class Ogr
    {
        public static void RegisterAll() => Native.OGRRegisterAll();

        /// <summary>Opens a vector data source, for update when update is 1.</summary>
        public static DataSource Open(string utf8_path, int update)
        {
            Native.CPLErrorReset();
            uint flags = (uint)(GdalConst.OF_VECTOR | (update != 0 ? GdalConst.OF_UPDATE : 0));
            IntPtr handle = Native.GDALOpenEx(Native.Utf8(utf8_path), flags, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero);
            if (handle == IntPtr.Zero) throw Native.Error("cannot open " + utf8_path);
            return new DataSource(handle);
        }

        public static Driver GetDriverByName(string name)
        {
            IntPtr handle = Native.GDALGetDriverByName(Native.Utf8(name));
            return handle == IntPtr.Zero ? null : new Driver(handle);
        }
    }

    public class Driver
    {
        private readonly IntPtr _handle;

        internal Driver(IntPtr handle) => _handle = handle;

        public DataSource CreateDataSource(string utf8_path, string[] options)
        {
            Native.CPLErrorReset();
            using (var list = new NativeStringList(options))
            {
                IntPtr handle = Native.GDALCreate(_handle, Native.Utf8(utf8_path), 0, 0, 0, 0, list.Handle);
                if (handle == IntPtr.Zero) throw Native.Error("cannot create " + utf8_path);
                return new DataSource(handle);
            }
        }
    }

    public partial class DataSource : IDisposable
    {
        internal IntPtr Handle { get; private set; }

        internal DataSource(IntPtr handle) => Handle = handle;

        public int GetLayerCount() => Native.GDALDatasetGetLayerCount(Handle);

        public Layer GetLayerByIndex(int index)
        {
            IntPtr layer = Native.GDALDatasetGetLayer(Handle, index);
            return layer == IntPtr.Zero ? null : new Layer(layer, this);
        }

        public Layer GetLayerByName(string layer_name)
        {
            IntPtr layer = Native.GDALDatasetGetLayerByName(Handle, Native.Utf8(layer_name));
            return layer == IntPtr.Zero ? null : new Layer(layer, this);
        }

        public Layer CopyLayer(Layer src_layer, string new_name, string[] options)
        {
            Native.CPLErrorReset();
            using (var list = new NativeStringList(options))
            {
                IntPtr layer = Native.GDALDatasetCopyLayer(Handle, src_layer.Handle, Native.Utf8(new_name), list.Handle);
                if (layer == IntPtr.Zero) throw Native.Error("cannot copy layer " + new_name);
                return new Layer(layer, this);
            }
        }

        /// <summary>
        /// This stub has no finalizer, so a data source that is never disposed is never closed by
        /// GDAL, which is where GDAL writes out buffered changes. GDAL's bindings close it when the
        /// object is finalized.
        /// </summary>
        public void Dispose()
        {
            if (Handle != IntPtr.Zero) Native.GDALClose(Handle);
            Handle = IntPtr.Zero;
        }
    }

    public partial class Layer
    {
        internal IntPtr Handle { get; }
        private readonly DataSource _owner;

        internal Layer(IntPtr handle, DataSource owner)
        {
            Handle = handle;
            _owner = owner;
        }

        public string GetName() => Native.FromUtf8(Native.OGR_L_GetName(Handle));

        public long GetFeatureCount(int force) => Native.OGR_L_GetFeatureCount(Handle, force);
    }
}
