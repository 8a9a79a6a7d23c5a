// Stand-in for GDAL's C# bindings (namespace OSGeo.OGR): layer creation, field definitions, features and
// geometries, for writing and reading vector data through GDAL's C API in Debian's libgdal (libgdal32).
using System;
using System.Runtime.InteropServices;

namespace OSGeo.OGR
{
    /// <summary>
    /// Only a few of GDAL's geometry types are listed here. The values match GDAL's 2D codes, but
    /// GDAL's own enum also has 25D, curve and collection members.
    /// </summary>
    public enum wkbGeometryType
    {
        wkbUnknown = 0,
        wkbPoint = 1,
        wkbLineString = 2,
        wkbPolygon = 3,
        wkbMultiPoint = 4,
        wkbMultiLineString = 5,
        wkbMultiPolygon = 6,
        wkbNone = 100
    }

    public enum FieldType
    {
        OFTInteger = 0,
        OFTReal = 2,
        OFTString = 4,
        OFTDateTime = 11
    }

    internal static class OgrNative
    {
        private const string Lib = "libgdal.so.32";

        [DllImport(Lib)] internal static extern IntPtr GDALDatasetCreateLayer(IntPtr ds, byte[] name, IntPtr srs, int type, IntPtr options);
        [DllImport(Lib)] internal static extern IntPtr OGR_Fld_Create(byte[] name, int type);
        [DllImport(Lib)] internal static extern void OGR_Fld_SetWidth(IntPtr field, int width);
        [DllImport(Lib)] internal static extern void OGR_Fld_Destroy(IntPtr field);
        [DllImport(Lib)] internal static extern int OGR_L_CreateField(IntPtr layer, IntPtr field, int approxOk);
        [DllImport(Lib)] internal static extern IntPtr OGR_L_GetLayerDefn(IntPtr layer);
        [DllImport(Lib)] internal static extern int OGR_L_CreateFeature(IntPtr layer, IntPtr feature);
        [DllImport(Lib)] internal static extern int OGR_L_SetAttributeFilter(IntPtr layer, byte[] where);
        [DllImport(Lib)] internal static extern void OGR_L_ResetReading(IntPtr layer);
        [DllImport(Lib)] internal static extern IntPtr OGR_L_GetNextFeature(IntPtr layer);
        [DllImport(Lib)] internal static extern IntPtr OGR_F_Create(IntPtr defn);
        [DllImport(Lib)] internal static extern void OGR_F_Destroy(IntPtr feature);
        [DllImport(Lib)] internal static extern int OGR_F_GetFieldIndex(IntPtr feature, byte[] name);
        [DllImport(Lib)] internal static extern void OGR_F_SetFieldString(IntPtr feature, int index, byte[] value);
        [DllImport(Lib)] internal static extern void OGR_F_SetFieldInteger(IntPtr feature, int index, int value);
        [DllImport(Lib)] internal static extern void OGR_F_SetFieldDouble(IntPtr feature, int index, double value);
        [DllImport(Lib)] internal static extern void OGR_F_SetFieldDateTime(IntPtr feature, int index, int year, int month, int day,
            int hour, int minute, int second, int tzFlag);
        [DllImport(Lib)] internal static extern int OGR_F_SetGeometryDirectly(IntPtr feature, IntPtr geometry);
        [DllImport(Lib)] internal static extern IntPtr OGR_G_CreateGeometryFromEsriJson(byte[] json);
        [DllImport(Lib)] internal static extern void OGR_G_DestroyGeometry(IntPtr geometry);
    }

    public static partial class Ogr
    {
        /// <summary>A geometry from its ESRI JSON text (GDAL sorts a polygon's rings into shells and holes by their turn).</summary>
        public static Geometry CreateGeometryFromEsriJson(string json)
        {
            Native.CPLErrorReset();
            IntPtr handle = OgrNative.OGR_G_CreateGeometryFromEsriJson(Native.Utf8(json));
            if (handle == IntPtr.Zero) throw Native.Error("cannot read the geometry");
            return new Geometry(handle, true);
        }
    }

    public partial class DataSource
    {
        public Layer CreateLayer(string name, OSR.SpatialReference srs, wkbGeometryType geom_type, string[] options)
        {
            Native.CPLErrorReset();
            using (var list = new NativeStringList(options))
            {
                IntPtr layer = OgrNative.GDALDatasetCreateLayer(Handle, Native.Utf8(name), srs == null ? IntPtr.Zero : srs.Handle, (int)geom_type, list.Handle);
                if (layer == IntPtr.Zero) throw Native.Error("cannot create layer " + name);
                return new Layer(layer, this);
            }
        }
    }

    public partial class Layer
    {
        public int CreateField(FieldDefn field_def, int approx_ok)
        {
            Native.CPLErrorReset();
            int err = OgrNative.OGR_L_CreateField(Handle, field_def.Handle, approx_ok);
            if (err != 0) throw Native.Error("cannot create field");
            return err;
        }

        public FeatureDefn GetLayerDefn() => new FeatureDefn(OgrNative.OGR_L_GetLayerDefn(Handle));

        public int CreateFeature(Feature feature)
        {
            Native.CPLErrorReset();
            int err = OgrNative.OGR_L_CreateFeature(Handle, feature.Handle);
            if (err != 0) throw Native.Error("cannot write the feature");
            return err;
        }

        public int SetAttributeFilter(string filter_string)
        {
            Native.CPLErrorReset();
            int err = OgrNative.OGR_L_SetAttributeFilter(Handle, Native.Utf8(filter_string));
            if (err != 0) throw Native.Error("bad filter " + filter_string);
            return err;
        }

        public void ResetReading() => OgrNative.OGR_L_ResetReading(Handle);

        /// <summary>The next feature of the layer, or null at the end.</summary>
        public Feature GetNextFeature()
        {
            IntPtr feature = OgrNative.OGR_L_GetNextFeature(Handle);
            return feature == IntPtr.Zero ? null : new Feature(feature);
        }
    }

    public class FieldDefn : IDisposable
    {
        internal IntPtr Handle { get; private set; }

        public FieldDefn(string name, FieldType field_type) => Handle = OgrNative.OGR_Fld_Create(Native.Utf8(name), (int)field_type);

        public void SetWidth(int width) => OgrNative.OGR_Fld_SetWidth(Handle, width);

        public void Dispose()
        {
            if (Handle != IntPtr.Zero) OgrNative.OGR_Fld_Destroy(Handle);
            Handle = IntPtr.Zero;
        }
    }

    /// <summary>A layer's schema, owned by its layer.</summary>
    public class FeatureDefn
    {
        internal IntPtr Handle { get; }

        internal FeatureDefn(IntPtr handle) => Handle = handle;
    }

    public class Feature : IDisposable
    {
        internal IntPtr Handle { get; private set; }

        public Feature(FeatureDefn feature_def) => Handle = OgrNative.OGR_F_Create(feature_def.Handle);

        internal Feature(IntPtr handle) => Handle = handle;

        /// <summary>The field's index, or -1 if the feature has no such field.</summary>
        public int GetFieldIndex(string field_name) => OgrNative.OGR_F_GetFieldIndex(Handle, Native.Utf8(field_name));

        public void SetField(int id, string value) => OgrNative.OGR_F_SetFieldString(Handle, id, Native.Utf8(value));

        public void SetField(int id, int value) => OgrNative.OGR_F_SetFieldInteger(Handle, id, value);

        public void SetField(int id, double value) => OgrNative.OGR_F_SetFieldDouble(Handle, id, value);

        /// <summary>
        /// The seconds are cut to a whole number and passed to OGR_F_SetFieldDateTime, so 12.75
        /// becomes 12. GDAL's bindings keep the fraction by calling OGR_F_SetFieldDateTimeEx.
        /// </summary>
        public void SetField(int id, int year, int month, int day, int hour, int minute, float second, int tzflag) =>
            OgrNative.OGR_F_SetFieldDateTime(Handle, id, year, month, day, hour, minute, (int)second, tzflag);


        /// <summary>Hands the geometry over to the feature, which frees it.</summary>
        public int SetGeometryDirectly(Geometry geom)
        {
            int err = OgrNative.OGR_F_SetGeometryDirectly(Handle, geom.Handle);
            geom.Release();
            return err;
        }


        /// <summary>
        /// Feature has no finalizer in this stub, so a feature that is not disposed is never freed.
        /// This holds whether it came from GetNextFeature or the constructor. GDAL's bindings free
        /// it on finalization.
        /// </summary>
        public void Dispose()
        {
            if (Handle != IntPtr.Zero) OgrNative.OGR_F_Destroy(Handle);
            Handle = IntPtr.Zero;
        }
    }

    public class Geometry : IDisposable
    {
        private bool _owned;

        internal IntPtr Handle { get; private set; }

        internal Geometry(IntPtr handle, bool owned)
        {
            Handle = handle;
            _owned = owned;
        }

        internal void Release() => _owned = false;


        public void Dispose()
        {
            if (_owned && Handle != IntPtr.Zero) OgrNative.OGR_G_DestroyGeometry(Handle);
            Handle = IntPtr.Zero;
        }
    }
}
