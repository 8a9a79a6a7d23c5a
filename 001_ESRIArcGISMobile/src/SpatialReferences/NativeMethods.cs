/*
 * Declares the native entry points of the library named by PeDllName and wraps three kinds of
 * native object (coordinate systems, geographic transformations and transformation lists) in
 * CriticalHandle subclasses. Each wrapper gets its pointer from a native create, clone or list
 * call and frees it in ReleaseHandle with the matching delete call. The explicit IntPtr
 * conversions hand the raw pointer to other native calls while the wrapper keeps ownership. The
 * pointer is only valid while that wrapper is alive. The list wrapper reads a native array of
 * GeoTransformationDefinition records and turns each one into a GeoTransformation.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;
using ESRI.ArcGIS.Mobile.Native;
using ESRI.ArcGIS.Mobile.CoreApi;
using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.SpatialReferences
{
  /// <summary>
  /// Every native call in this namespace goes through these declarations. They map managed names
  /// onto exported entry points and marshal strings as wide (LPWStr) text.
  /// </summary>
  static class NativeMethods
  {
    #region Constants

    /// <summary>
    /// Shared by every DllImport below and by the static constructor, so the loaded library and the
    /// bound entry points are the same file.
    /// </summary>
    internal const string PeDllName = "pe.dll";
    /// <summary>
    /// Capacity of the StringBuilder given to the to-string calls. The native side writes into that
    /// caller-owned buffer.
    /// </summary>
    internal const int PE_BUFFER_MAX = 1024;
    /// <summary>
    /// Capacity used for the transformation name buffer in GeoTransformationHandle.Name.
    /// </summary>
    internal const int PE_NAME_MAX = 64;
    /// <summary>
    /// Length of the parameter handle array and of each name array in GeoTransformationDefinition,
    /// so it must match the native layout.
    /// </summary>
    internal const int PE_PARM_MAX = 16;
    internal const int PE_TYPE_LINUNIT = 256;
    internal const int PE_TYPE_ANGUNIT = 512;

    #endregion

    #region Constructor

    /// <summary>
    /// Runs before the first use of any member of this class, including the extern methods, so the
    /// library is loaded before any entry point is bound.
    /// </summary>
    static NativeMethods()
    {
      WindowsApi.LoadCore(PeDllName);
    }

    #endregion

    #region Methods

    /// <summary>
    /// Takes any native object pointer. It is used on coordinate systems, transformations and
    /// transformation methods.
    /// </summary>
    [DllImport(PeDllName, EntryPoint = "pe_factory_code")]
    internal static extern int GetFactoryCode(IntPtr handle);

    [DllImport(PeDllName, EntryPoint = "pe_factory_type")]
    internal static extern int GetFactoryType(IntPtr handle);

    // ReSharper disable InconsistentNaming
    [DllImport(PeDllName, EntryPoint = "pe_coordsys_from_string_w")]
    internal static extern IntPtr CreateCoordSys(
      [MarshalAs(UnmanagedType.LPWStr)] 
    string coordinateSystemString);

    /// <summary>
    /// Factory overload: builds a coordinate system from a numeric code instead of a definition
    /// string.
    /// </summary>
    [DllImport(PeDllName, EntryPoint = "pe_factory_coordsys")]
    internal static extern IntPtr CreateCoordSys(int coordinateSystemCode);

    [DllImport(PeDllName, EntryPoint = "pe_coordsys_clone")]
    internal static extern IntPtr CloneCoordSys(IntPtr handle);

    /// <summary>
    /// Called only from CoordinateSystemHandle.ReleaseHandle, which owns the pointer.
    /// </summary>
    [DllImport(PeDllName, EntryPoint = "pe_coordsys_del")]
    internal static extern void DeleteCoordSys(IntPtr handle);

    /// <summary>
    /// Native predicates here return an int. The wrappers treat exactly 1 as true.
    /// </summary>
    [DllImport(PeDllName, EntryPoint = "pe_coordsys_p")]
    internal static extern int IsValid(IntPtr handle);

    /// <summary>
    /// Fills the caller's buffer. The caller sizes it at PE_BUFFER_MAX.
    /// </summary>
    [DllImport(PeDllName, EntryPoint = "pe_coordsys_to_string_w")]
    internal static extern void GetCoordSysString(IntPtr csHandle,
      [MarshalAs(UnmanagedType.LPWStr)] 
      StringBuilder nativeString);

    [DllImport(PeDllName, EntryPoint = "pe_geogcs_p")]
    internal static extern int IsGeoCoordSys(IntPtr csHandle);

    [DllImport(PeDllName, EntryPoint = "pe_coordsys_eq")]
    internal static extern int AreCoordSysEqual(IntPtr csHandle1, IntPtr csHandle2);

    [DllImport(PeDllName, EntryPoint = "pe_geogcs_unit")]
    internal static extern IntPtr GetGeoCoordSysUnit(IntPtr csHandle);

    [DllImport(PeDllName, EntryPoint = "pe_geogcs_datum")]
    internal static extern IntPtr GetDatum(IntPtr csHandle);

    [DllImport(PeDllName, EntryPoint = "pe_projcs_p")]
    internal static extern int IsPrjCoordSys(IntPtr csHandle);

    /// <summary>
    /// Returns the geographic system underneath a projected one. SemiAxis and
    /// GeographicCoordinateSystemHandle use it.
    /// </summary>
    [DllImport(PeDllName, EntryPoint = "pe_projcs_geogcs")]
    internal static extern IntPtr GetGcsFromPcs(IntPtr csHandle);

    [DllImport(PeDllName, EntryPoint = "pe_projcs_unit")]
    internal static extern IntPtr GetPrjCoordSysUnit(IntPtr csHandle);

    /// <summary>
    /// Converts in place. [In, Out] copies the converted values back into the managed array, and
    /// coordinateCount is the number of points, not doubles.
    /// </summary>
    [DllImport(PeDllName, EntryPoint = "pe_geog_to_proj")]
    internal static extern int Project(IntPtr projHandle,
      int coordinateCount,
      [In, Out] double[,] coordinates);

    [DllImport(PeDllName, EntryPoint = "pe_proj_to_geog")]
    internal static extern int Unproject(IntPtr projHandle,
      int coordinateCount,
      [In, Out] double[,] coordinates);

    /// <summary>
    /// The result comes back through the ref argument. The return value carries nothing.
    /// </summary>
    [DllImport(PeDllName, EntryPoint = "pe_spheroid_axis_w")]
    internal static extern void GetSemiAxis(IntPtr spheroidHandle,
      [In, Out] ref double semiAxis);

    [DllImport(PeDllName, EntryPoint = "pe_datum_spheroid")]
    internal static extern IntPtr GetSpheroid(IntPtr datumHandle);

    /// <summary>
    /// Paired with DeletePcsInfo. GeneratePcsInfo in CoordinateSystemHandle deletes what this
    /// returns.
    /// </summary>
    [DllImport(PeDllName, EntryPoint = "pe_pcsinfo_generate")]
    internal static extern IntPtr GeneratePcsInfo(IntPtr csHandle);

    [DllImport(PeDllName, EntryPoint = "pe_pcsinfo_del")]
    internal static extern void DeletePcsInfo(IntPtr pcsInfoHandle);

    /// <summary>
    /// Builds a transformation from two geographic system pointers, a method pointer and an array
    /// of parameter pointers.
    /// </summary>
    [DllImport(PeDllName, EntryPoint = "pe_geogtran_new_w")]
    internal static extern IntPtr CreateGeoTransformation(
      [MarshalAs(UnmanagedType.LPWStr)] 
      string name,
      IntPtr geogCSHandle1, IntPtr geogCSHandle2, IntPtr methodHandle,
      IntPtr[] parametersHandle);

    [DllImport(PeDllName, EntryPoint = "pe_geogtran_from_string_w")]
    internal static extern IntPtr CreateGeoTransformation(
      [MarshalAs(UnmanagedType.LPWStr)] 
      string geoTransformationString);

    [DllImport(PeDllName, EntryPoint = "pe_geogtran_eq")]
    internal static extern int AreGeoTransformationEqual(IntPtr handle1, IntPtr handle2);

    [DllImport(PeDllName, EntryPoint = "pe_geogtran_clone")]
    internal static extern IntPtr CloneGeoTransformation(IntPtr handle);

    [DllImport(PeDllName, EntryPoint = "pe_geogtran_method")]
    internal static extern IntPtr GetGeoTransformationMethod(IntPtr handle);

    [DllImport(PeDllName, EntryPoint = "pe_geogtran_geogcs1")]
    internal static extern IntPtr GetGeoCoordinateSystem1(IntPtr handle);

    [DllImport(PeDllName, EntryPoint = "pe_geogtran_geogcs2")]
    internal static extern IntPtr GetGeoCoordinateSystem2(IntPtr handle);

    [DllImport(PeDllName, EntryPoint = "pe_geogtran_del")]
    internal static extern void DeleteGeoTransformation(IntPtr handle);

    /// <summary>
    /// elevations may be passed as null, as Transform does. direction picks system 1 to 2 or 2 to
    /// 1.
    /// </summary>
    [DllImport(PeDllName, EntryPoint = "pe_geog_to_geog")]
    internal static extern int GeogToGeog(IntPtr geoTranHandle,
      int coordinateCount,
      [In, Out] double[,] coordinates,
      [In, Out] double[] elevations,
      TransformationDirection direction);

    /// <summary>
    /// Fills a caller-allocated array. GetTransformationParameters gives it PE_PARM_MAX slots.
    /// </summary>
    [DllImport(PeDllName, EntryPoint = "pe_geogtran_parameters")]
    internal static extern void QueryGeoTransformationParameters(IntPtr handle,
      [In, Out] IntPtr[] parameters);

    [DllImport(PeDllName, EntryPoint = "pe_geogtran_to_string_w")]
    internal static extern void GetGeoTransformationString(IntPtr handle,
      [MarshalAs(UnmanagedType.LPWStr)] 
      StringBuilder nativeString);

    [DllImport(PeDllName, EntryPoint = "pe_geogtran_name_w")]
    internal static extern void GetGeoTransformationName(IntPtr handle,
      [MarshalAs(UnmanagedType.LPWStr)] 
      StringBuilder nativeString);

    [DllImport(PeDllName, EntryPoint = "pe_factory_geogtran")]
    internal static extern IntPtr CreateGeoTransformation(int geoTransformationCode);

    /// <summary>
    /// Returns a pointer to a contiguous block of GeoTransformationDefinition records. The number
    /// of records comes back through listCount.
    /// </summary>
    [DllImport(PeDllName, EntryPoint = "pe_factory_gtlist")]
    internal static extern IntPtr GetGeotransformationList(
      IntPtr csHandle1, IntPtr csHandle2, int stepCount, [In, Out] ref int listCount);

    /// <summary>
    /// Frees the block returned by GetGeotransformationList.
    /// </summary>
    [DllImport(PeDllName, EntryPoint = "pe_factory_gtlist_del")]
    internal static extern IntPtr DeleteGeoTransformationList(IntPtr handle);

    [DllImport(PeDllName, EntryPoint = "pe_method_new_w")]
    internal static extern IntPtr CreateMethod(
      [MarshalAs(UnmanagedType.LPWStr)] 
      string methodName);

    /// <summary>
    /// Writes the method's default parameter pointers into the caller's array.
    /// </summary>
    [DllImport(PeDllName, EntryPoint = "pe_parameter_method_defaults")]
    internal static extern void QueryDefaultParameters(IntPtr methodHandle,
      [In, Out] IntPtr[] parameters);

    /// <summary>
    /// Sets one parameter's value through its pointer.
    /// </summary>
    [DllImport(PeDllName, EntryPoint = "pe_parameter_value_set")]
    internal static extern void SetParameterValue(IntPtr parameterHandle, double value);

    /// <summary>
    /// Reads one parameter's value through the ref argument.
    /// </summary>
    [DllImport(PeDllName, EntryPoint = "pe_parameter_value_w")]
    internal static extern void GetParameterValue(IntPtr parameterHandle,
      [In, Out] ref double value);

    /// <summary>
    /// Creates a unit from a numeric code. The overload below creates one from a name and a factor.
    /// </summary>
    [DllImport(PeDllName, EntryPoint = "pe_factory_unit")]
    internal static extern IntPtr CreateUnit(int unitCode);

    [DllImport(PeDllName, EntryPoint = "pe_unit_new_w")]
    internal static extern IntPtr CreateUnit(
      [MarshalAs(UnmanagedType.LPWStr)] 
      string unitName, double factor);

    [DllImport(PeDllName, EntryPoint = "pe_unit_name_w")]
    internal static extern void GetUnitName(IntPtr unitHandle,
      [In, Out, MarshalAs(UnmanagedType.LPWStr)] 
    StringBuilder name);

    /// <summary>
    /// Reads the unit factor through the ref argument.
    /// </summary>
    [DllImport(PeDllName, EntryPoint = "pe_unit_factor_w")]
    internal static extern void GetUnitFactor(IntPtr unitHandle, [In, Out] ref double factor);

    [DllImport(PeDllName, EntryPoint = "pe_unit_clone")]
    internal static extern IntPtr CloneUnit(IntPtr handle);

    [DllImport(PeDllName, EntryPoint = "pe_unit_eq")]
    internal static extern int UnitsAreEqual(IntPtr unitHandle1, IntPtr unitHandle2);

    [DllImport(PeDllName, EntryPoint = "pe_unit_del")]
    internal static extern int DeleteUnit(IntPtr unitHandle);

    [DllImport(PeDllName, EntryPoint = "pe_unit_type")]
    internal static extern int GetUnitType(IntPtr unitHandle);
    // ReSharper restore InconsistentNaming

    #endregion

    internal enum TransformationDirection
    {
      /// <summary>
      /// Marshaled as its int value, so these numbers must match what the native transform call
      /// expects.
      /// </summary>
      PE_TRANSFORM_1_TO_2 = 0,
      PE_TRANSFORM_2_TO_1 = 1,
    }

    /// <summary>
    /// Read by Marshal.PtrToStructure in GeoTransformationListHandle. Sequential layout means field
    /// order and the fixed PE_PARM_MAX-length name arrays set the record size that the enumerator
    /// steps by.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    internal class GeoTransformationDefinition
    {
      public int StepCount;
      public TransformationDirection Direction1;
      public TransformationDirection Direction2;
      public int Code1;
      public int Code2;
      [MarshalAs(UnmanagedType.ByValArray, SizeConst = PE_PARM_MAX)]
      private int[] name1;
      [MarshalAs(UnmanagedType.ByValArray, SizeConst = PE_PARM_MAX)]
      private int[] name2;
      public IntPtr GeoTransformationHandle1;
      public IntPtr GeoTransformationHandle2;
    }

    /// <summary>
    /// Explicit layout. The five doubles fill the first 40 bytes at 8-byte steps.
    /// </summary>
    [StructLayout(LayoutKind.Explicit)]
    internal class ProjectedCoordinateSystemInfo
    {
      [FieldOffset(0)]
      public double CentralMeridian;
      [FieldOffset(8)]
      public double DomainMinX;
      [FieldOffset(16)]
      public double DomainMinY;
      [FieldOffset(24)]
      public double DomainMaxX;
      [FieldOffset(32)]
      public double DomainMaxY;
      [FieldOffset(40)]
      public int NorthPoleLocation;
      [FieldOffset(42)]
      public int NorthPoleGeometry;
      [FieldOffset(44)]
      public int SouthPoleLocation;
      [FieldOffset(46)]
      public int SouthPoleGeometry;
      [FieldOffset(48)]
      public int IsHorizonEdgeDuplicated;
      [FieldOffset(49)]
      public int IshorizonConvexHull;
      [FieldOffset(50)]
      public int IsEntireWorld;
      [FieldOffset(51)]
      public int IsDensificationNeeded;
      [FieldOffset(52)]
      public int IsCentralMeridianVertical;
      [FieldOffset(53)]
      public int IsDomainPresent;
      [FieldOffset(54)]
      public int IsPcsLineHorizonPresent;
    }
  }

  /// <summary>
  /// Owns one native coordinate system. A zero pointer marks it invalid, and ReleaseHandle deletes
  /// the native object.
  /// </summary>
  class CoordinateSystemHandle : CriticalHandleZeroIsInvalid
  {
    /// <summary>
    /// Gives out the raw pointer without transferring ownership. The wrapper still deletes it on
    /// release.
    /// </summary>
    public static explicit operator IntPtr(CoordinateSystemHandle criticalHandle)
    {
      return criticalHandle.handle;
    }

    /// <summary>
    /// Takes ownership of a pointer already created, as Clone does.
    /// </summary>
    private CoordinateSystemHandle(IntPtr handle) : base(handle)
    {
    }

    /// <summary>
    /// Starts invalid. Nothing is deleted on release.
    /// </summary>
    internal CoordinateSystemHandle() : base(IntPtr.Zero)
    {
    }

    /// <summary>
    /// If the native parse fails and returns zero, the wrapper stays invalid.
    /// </summary>
    internal CoordinateSystemHandle(string coordinateSystemString)
      : base(IntPtr.Zero)
    {
      handle = NativeMethods.CreateCoordSys(coordinateSystemString);
    }

    internal CoordinateSystemHandle(int coordinateSystemCode)
      : base(IntPtr.Zero)
    {
      handle = NativeMethods.CreateCoordSys(coordinateSystemCode);
    }

    /// <summary>
    /// The returned wrapper owns the new native copy. The source pointer stays with its owner.
    /// </summary>
    internal static CoordinateSystemHandle Clone(IntPtr handle)
    {
      return new CoordinateSystemHandle(NativeMethods.CloneCoordSys(handle));
    }

    internal CoordinateSystemHandle Clone()
    {
      return Clone(handle);
    }

    /// <summary>
    /// CriticalHandle calls this only for a handle that is not invalid, so a zero pointer never
    /// reaches the delete call.
    /// </summary>
    protected override bool ReleaseHandle()
    {
      NativeMethods.DeleteCoordSys(handle);

      return base.ReleaseHandle();
    }

    internal bool IsGeographicCoordinateSystem
    {
      get { return NativeMethods.IsGeoCoordSys(handle) == 1; }
    }

    internal bool IsProjectedCoordinateSystem
    {
      get { return NativeMethods.IsPrjCoordSys(handle) == 1; }
    }

    internal bool IsCoordinateSystem
    {
      get { return NativeMethods.IsValid(handle) == 1; }
    }

    internal IntPtr UnitHandle
    {
      get
      {
        // Geographic and projected systems keep their unit behind different native calls, so the
        // kind is checked first.
        return IsGeographicCoordinateSystem
                 ? NativeMethods.GetGeoCoordSysUnit(handle)
                 : NativeMethods.GetPrjCoordSysUnit(handle);
      }
    }

    /// <summary>
    /// Trace: for a projected system it goes to its geographic system, then the datum, then the
    /// spheroid, then the axis. A geographic system starts at its own datum. It returns 0 if the
    /// native call writes nothing.
    /// </summary>
    internal double SemiAxis
    {
      get
      {
        double semiAxis = 0;

        var spheroindHandle =
          NativeMethods.GetSpheroid(
            NativeMethods.GetDatum(IsGeographicCoordinateSystem ? handle : NativeMethods.GetGcsFromPcs(handle)));
        
        NativeMethods.GetSemiAxis(spheroindHandle, ref semiAxis);

        return semiAxis;
      }
    }

    public override string ToString()
    {
      // Native output is limited to PE_BUFFER_MAX characters.
      var systemString = new StringBuilder(NativeMethods.PE_BUFFER_MAX);

      NativeMethods.GetCoordSysString(handle, systemString);

      return systemString.ToString();
    }

    internal IntPtr GeographicCoordinateSystemHandle
    {
      get { return IsGeographicCoordinateSystem ? handle : NativeMethods.GetGcsFromPcs(handle); }
    }

    internal int FactoryCode
    {
      get { return NativeMethods.GetFactoryCode(handle); }
    }

    /// <summary>
    /// Geographic systems leave the array unchanged. For double[3,2], Length is 6, and 6 &gt;&gt; 1
    /// gives 3 points.
    /// </summary>
    internal void Project(double[,] xyArray)
    {
      if (IsGeographicCoordinateSystem)
        return;

      NativeMethods.Project(handle, xyArray.Length >> 1, xyArray);
    }

    /// <summary>
    /// Same point count rule as Project. It converts projected values back to geographic in place.
    /// </summary>
    internal void Unproject(double[,] xyArray)
    {
      if (IsGeographicCoordinateSystem)
        return;

      NativeMethods.Unproject(handle, xyArray.Length >> 1, xyArray);
    }

    /// <summary>
    /// A null argument gives false without calling native code.
    /// </summary>
    public bool EquivalentTo(CoordinateSystemHandle other)
    {
      if (other == null)
        return false;
      return NativeMethods.AreCoordSysEqual(handle, other.handle) == 1;
    }

    /// <summary>
    /// A zero pointer gives false without calling native code.
    /// </summary>
    public bool EquivalentTo(IntPtr other)
    {
      if (other == System.IntPtr.Zero)
        return false;

      return NativeMethods.AreCoordSysEqual(handle, other) == 1;
    }

    /// <summary>
    /// Skipped for geographic systems. The info object is deleted right after creation, and only
    /// when the call returned a nonzero pointer.
    /// </summary>
    internal void GeneratePcsInfo()
    {
      if (IsGeographicCoordinateSystem)
        return;

      IntPtr pcsInfoHandle = NativeMethods.GeneratePcsInfo(handle);
      if (pcsInfoHandle != System.IntPtr.Zero)
        NativeMethods.DeletePcsInfo(pcsInfoHandle);
    }
  }

  /// <summary>
  /// Same ownership pattern as CoordinateSystemHandle, for a native geographic transformation.
  /// </summary>
  class GeoTransformationHandle : CriticalHandleZeroIsInvalid
  {
    public static explicit operator IntPtr(GeoTransformationHandle criticalHandle)
    {
      return criticalHandle.handle;
    }

    private GeoTransformationHandle(IntPtr handle) : base(handle)
    {
    }

    internal GeoTransformationHandle() : base(IntPtr.Zero)
    {
    }

    /// <summary>
    /// The two system wrappers are passed as raw pointers and keep their ownership. Their lifetime
    /// must cover this native call.
    /// </summary>
    internal GeoTransformationHandle(string name, CoordinateSystemHandle geogCSHandle1,
                                          CoordinateSystemHandle geogCSHandle2,
                                          IntPtr methodHandle, IntPtr[] parametersHandle)
      : base(IntPtr.Zero)
    {
      handle = NativeMethods.CreateGeoTransformation(name, (IntPtr)geogCSHandle1, (IntPtr)geogCSHandle2, methodHandle, parametersHandle);
    }

    internal GeoTransformationHandle(string geoTransformationString) : base(IntPtr.Zero)
    {
      handle = NativeMethods.CreateGeoTransformation(geoTransformationString);
    }

    internal GeoTransformationHandle(int geoTransformationCode) : base(IntPtr.Zero)
    {
      handle = NativeMethods.CreateGeoTransformation(geoTransformationCode);
    }

    internal static GeoTransformationHandle Clone(IntPtr handle)
    {
      return new GeoTransformationHandle(NativeMethods.CloneGeoTransformation(handle));
    }

    internal GeoTransformationHandle Clone()
    {
      return Clone(handle);
    }

    public override string ToString()
    {
      StringBuilder geoTransformationString = new StringBuilder(NativeMethods.PE_BUFFER_MAX);
      
      NativeMethods.GetGeoTransformationString(handle, geoTransformationString);

      return geoTransformationString.ToString();
    }

    internal string Name
    {
      get
      {
        // Name output is limited to PE_NAME_MAX characters.
        var geoTransfomationName = new StringBuilder(NativeMethods.PE_NAME_MAX);
        NativeMethods.GetGeoTransformationName(handle, geoTransfomationName);

        return geoTransfomationName.ToString();
      }
    }

    internal int FactoryCode
    {
      get { return NativeMethods.GetFactoryCode(handle); }
    }

    protected override bool ReleaseHandle()
    {
      NativeMethods.DeleteGeoTransformation(handle);

      return base.ReleaseHandle();
    }

    internal int MethodFactoryCode
    {
      // Fetches the transformation's method pointer and asks for that method's factory code.
      get { return NativeMethods.GetFactoryCode(NativeMethods.GetGeoTransformationMethod(handle)); }
    }

    internal IntPtr[] GetTransformationParameters()
    {
      // Always PE_PARM_MAX slots, whatever the method's actual parameter count.
      var parametersHandles = new IntPtr[NativeMethods.PE_PARM_MAX];
      NativeMethods.QueryGeoTransformationParameters(handle, parametersHandles);

      return parametersHandles;
    }

    /// <summary>
    /// GetLength(0) is the point count for a [n,2] array. For example, double[4,2] gives 4. Values
    /// are rewritten in place, with no elevations.
    /// </summary>
    internal void Transform([In, Out] double[,] coordinates, NativeMethods.TransformationDirection direction)
    {
      NativeMethods.GeogToGeog(handle, coordinates.GetLength(0), coordinates, null, direction);
    }

    internal IntPtr GeographicCoordinateSystemHandle1
    {
      get { return NativeMethods.GetGeoCoordinateSystem1(handle); }
    }

    internal IntPtr GeographicCoordinateSystemHandle2
    {
      get { return NativeMethods.GetGeoCoordinateSystem2(handle); }
    }

    public bool EquivalentTo(GeoTransformationHandle other)
    {
      if (other == null)
        return false;

      return NativeMethods.AreGeoTransformationEqual(handle, other.handle) == 1;
    }

    public bool EquivalentTo(IntPtr other)
    {
      if (other == System.IntPtr.Zero)
        return false;

      return NativeMethods.AreGeoTransformationEqual(handle, other) == 1;
    }
  }

  /// <summary>
  /// Owns a native list of candidate transformations between two systems. The record count is fixed
  /// at construction.
  /// </summary>
  class GeoTransformationListHandle : CriticalHandleZeroIsInvalid
  {
    /// <summary>
    /// Written by the native call through ref. It stays 0 for the parameterless constructor, so
    /// enumeration yields nothing.
    /// </summary>
    int m_listCount = 0;

    public static explicit operator IntPtr(GeoTransformationListHandle criticalHandle)
    {
      return criticalHandle.handle;
    }

    private GeoTransformationListHandle(IntPtr handle) : base(handle)
    {
    }

    internal GeoTransformationListHandle() : base(IntPtr.Zero)
    {
    }

    internal GeoTransformationListHandle(IntPtr csHandle1, IntPtr csHandle2)
      : base(IntPtr.Zero)
    {
      // Asks for transformations between the two systems, passing a step count of 1.
      handle = NativeMethods.GetGeotransformationList(csHandle1, csHandle2, 1, ref m_listCount);
    }

    protected override bool ReleaseHandle()
    {
      NativeMethods.DeleteGeoTransformationList(handle);

      return base.ReleaseHandle();
    }

    /// <summary>
    /// Used for pointer arithmetic when walking the record block.
    /// </summary>
    public int ToInt32()
    {
      return handle.ToInt32();
    }

    /// <summary>
    /// Lazy iterator: records are read only as the caller enumerates, so this wrapper must stay
    /// alive until enumeration ends. Record i is read at base + i × Marshal.SizeOf(record).
    /// </summary>
    internal IEnumerable<GeoTransformation> GetEnumerator()
    {
      int currentOffset = 0;
      for (int i = 0; i < m_listCount; i++)
      {
        var gtDefinition = (NativeMethods.GeoTransformationDefinition)
                                   Marshal.PtrToStructure(new IntPtr(ToInt32() + currentOffset),
                                                          typeof(NativeMethods.GeoTransformationDefinition));
        
        // Advancing by the managed marshal size assumes the native records are packed at that
        // size.
        currentOffset += Marshal.SizeOf(gtDefinition);

        // Each definition is copied out of native memory before GeoTransformation is built from
        // it.
        yield return new GeoTransformation(gtDefinition);
      }
    }
  }
}
