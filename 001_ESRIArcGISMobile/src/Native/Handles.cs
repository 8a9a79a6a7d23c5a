// Handle wrappers of the native core objects the map and cache code holds.
using System;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.Native
{
  /// <summary>
  /// Owns a native attribute pointer and frees it through Attribute_Release; the wrappers below
  /// repeat this shape, each with its own native free function.
  /// </summary>
  internal class AttributeHandle : CriticalHandleZeroIsInvalid
  {
    /// <summary>
    /// Lets a wrapper be passed straight to native calls; a null wrapper becomes IntPtr.Zero
    /// instead of throwing.
    /// </summary>
    public static implicit operator IntPtr(AttributeHandle criticalHandle)
    {
      return criticalHandle == null ? IntPtr.Zero : criticalHandle.handle;
    }

    /// <summary>
    /// Each conversion builds a new wrapper around the raw pointer, and that wrapper's
    /// ReleaseHandle calls the native release on it.
    /// </summary>
    public static implicit operator AttributeHandle(IntPtr handle)
    {
      return new AttributeHandle(handle);
    }

    internal AttributeHandle(IntPtr handle)
      : base(handle)
    {
    }

    /// <summary>
    /// Wraps a zero pointer; such a wrapper converts back to IntPtr.Zero.
    /// </summary>
    internal AttributeHandle()
      : base(IntPtr.Zero)
    {
    }

    /// <summary>
    /// Frees the native object first and then runs the base class's release, whose result is
    /// returned.
    /// </summary>
    protected override bool ReleaseHandle()
    {
      NativeMethods.Attribute_Release(this.handle);
      return base.ReleaseHandle();
    }
  }

  /// <summary>
  /// Same ownership pattern for native geometries, freed with Geometry_Release.
  /// </summary>
  internal class GeometryHandle : CriticalHandleZeroIsInvalid
  {
    public static implicit operator IntPtr(GeometryHandle criticalHandle)
    {
      return criticalHandle == null ? IntPtr.Zero : criticalHandle.handle;
    }

    public static implicit operator GeometryHandle(IntPtr handle)
    {
      return new GeometryHandle(handle);
    }

    internal GeometryHandle(IntPtr handle)
      : base(handle)
    {
    }

    internal GeometryHandle()
      : base(IntPtr.Zero)
    {
    }

    protected override bool ReleaseHandle()
    {
      NativeMethods.Geometry_Release(this.handle);
      return base.ReleaseHandle();
    }
  }

  /// <summary>
  /// Same pattern for native renderers, freed with Renderer_Release.
  /// </summary>
  internal class RendererHandle : CriticalHandleZeroIsInvalid
  {
    public static implicit operator IntPtr(RendererHandle criticalHandle)
    {
      return criticalHandle == null ? IntPtr.Zero : criticalHandle.handle;
    }

    public static implicit operator RendererHandle(IntPtr handle)
    {
      return new RendererHandle(handle);
    }

    internal RendererHandle(IntPtr handle)
      : base(handle)
    {
    }

    internal RendererHandle()
      : base(IntPtr.Zero)
    {
    }

    protected override bool ReleaseHandle()
    {
      NativeMethods.Renderer_Release(this.handle);
      return base.ReleaseHandle();
    }
  }

  /// <summary>
  /// Same pattern for native brushes, freed with Brush_Release.
  /// </summary>
  internal class BrushHandle : CriticalHandleZeroIsInvalid
  {
    public static implicit operator IntPtr(BrushHandle criticalHandle)
    {
      return criticalHandle == null ? IntPtr.Zero : criticalHandle.handle;
    }

    public static implicit operator BrushHandle(IntPtr handle)
    {
      return new BrushHandle(handle);
    }

    internal BrushHandle(IntPtr handle)
      : base(handle)
    {
    }

    internal BrushHandle()
      : base(IntPtr.Zero)
    {
    }

    protected override bool ReleaseHandle()
    {
      NativeMethods.Brush_Release(this.handle);
      return base.ReleaseHandle();
    }
  }

  /// <summary>
  /// Same pattern for native pens, freed with Pen_Release.
  /// </summary>
  internal class PenHandle : CriticalHandleZeroIsInvalid
  {
    public static implicit operator IntPtr(PenHandle criticalHandle)
    {
      return criticalHandle == null ? IntPtr.Zero : criticalHandle.handle;
    }

    public static implicit operator PenHandle(IntPtr handle)
    {
      return new PenHandle(handle);
    }

    internal PenHandle(IntPtr handle)
      : base(handle)
    {
    }

    internal PenHandle()
      : base(IntPtr.Zero)
    {
    }

    protected override bool ReleaseHandle()
    {
      NativeMethods.Pen_Release(this.handle);
      return base.ReleaseHandle();
    }
  }

  /// <summary>
  /// Same pattern for native fonts, freed with Font_Release.
  /// </summary>
  internal class FontHandle : CriticalHandleZeroIsInvalid
  {
    public static implicit operator IntPtr(FontHandle criticalHandle)
    {
      return criticalHandle == null ? IntPtr.Zero : criticalHandle.handle;
    }

    public static implicit operator FontHandle(IntPtr handle)
    {
      return new FontHandle(handle);
    }

    internal FontHandle(IntPtr handle)
      : base(handle)
    {
    }

    internal FontHandle()
      : base(IntPtr.Zero)
    {
    }

    protected override bool ReleaseHandle()
    {
      NativeMethods.Font_Release(this.handle);
      return base.ReleaseHandle();
    }
  }

  /// <summary>
  /// Same pattern for native super polygons, freed with SuperPolygon_Release.
  /// </summary>
  internal class SuperPolygonHandle : CriticalHandleZeroIsInvalid
  {
    public static implicit operator IntPtr(SuperPolygonHandle criticalHandle)
    {
      return criticalHandle == null ? IntPtr.Zero : criticalHandle.handle;
    }

    public static implicit operator SuperPolygonHandle(IntPtr handle)
    {
      return new SuperPolygonHandle(handle);
    }

    internal SuperPolygonHandle(IntPtr handle)
      : base(handle)
    {
    }

    internal SuperPolygonHandle()
      : base(IntPtr.Zero)
    {
    }

    protected override bool ReleaseHandle()
    {
      NativeMethods.SuperPolygon_Release(this.handle);
      return base.ReleaseHandle();
    }
  }

  /// <summary>
  /// Same pattern for native symbol map iterators.
  /// </summary>
  internal class SymbolMapIteratorHandle : CriticalHandleZeroIsInvalid
  {
    public static implicit operator IntPtr(SymbolMapIteratorHandle criticalHandle)
    {
      return criticalHandle == null ? IntPtr.Zero : criticalHandle.handle;
    }

    public static implicit operator SymbolMapIteratorHandle(IntPtr handle)
    {
      return new SymbolMapIteratorHandle(handle);
    }

    internal SymbolMapIteratorHandle(IntPtr handle)
      : base(handle)
    {
    }

    internal SymbolMapIteratorHandle()
      : base(IntPtr.Zero)
    {
    }

    protected override bool ReleaseHandle()
    {
      // Unlike the other wrappers, this one frees its iterator with a delete call rather than a
      // release call.
      NativeMethods.SymbolMapIterator_Delete(this.handle);
      return base.ReleaseHandle();
    }
  }

  /// <summary>
  /// Same pattern for native field schemas, freed with FieldSchema_Release.
  /// </summary>
  internal class FieldSchemaHandle : CriticalHandleZeroIsInvalid
  {
    public static implicit operator IntPtr(FieldSchemaHandle criticalHandle)
    {
      return criticalHandle == null ? IntPtr.Zero : criticalHandle.handle;
    }

    public static implicit operator FieldSchemaHandle(IntPtr handle)
    {
      return new FieldSchemaHandle(handle);
    }

    internal FieldSchemaHandle(IntPtr handle)
      : base(handle)
    {
    }

    internal FieldSchemaHandle()
      : base(IntPtr.Zero)
    {
    }

    protected override bool ReleaseHandle()
    {
      NativeMethods.FieldSchema_Release(this.handle);
      return base.ReleaseHandle();
    }
  }

  /// <summary>
  /// Same pattern for native coded value schemas, freed with CodedValueSchema_Release.
  /// </summary>
  internal class CodedValueSchemaHandle : CriticalHandleZeroIsInvalid
  {
    public static implicit operator IntPtr(CodedValueSchemaHandle criticalHandle)
    {
      return criticalHandle == null ? IntPtr.Zero : criticalHandle.handle;
    }

    public static implicit operator CodedValueSchemaHandle(IntPtr handle)
    {
      return new CodedValueSchemaHandle(handle);
    }

    internal CodedValueSchemaHandle(IntPtr handle)
      : base(handle)
    {
    }

    internal CodedValueSchemaHandle()
      : base(IntPtr.Zero)
    {
    }

    protected override bool ReleaseHandle()
    {
      NativeMethods.CodedValueSchema_Release(this.handle);
      return base.ReleaseHandle();
    }
  }

  /// <summary>
  /// Owns a native list of extents and can copy them out as managed envelopes.
  /// </summary>
  internal class ExtentListHandle : CriticalHandleZeroIsInvalid
  {
    public static implicit operator IntPtr(ExtentListHandle criticalHandle)
    {
      return criticalHandle == null ? IntPtr.Zero : criticalHandle.handle;
    }

    public static implicit operator ExtentListHandle(IntPtr handle)
    {
      return new ExtentListHandle(handle);
    }

    internal ExtentListHandle(IntPtr handle)
      : base(handle)
    {
    }

    internal ExtentListHandle()
      : base(IntPtr.Zero)
    {
    }

    /// <summary>
    /// The extents in the list.
    /// </summary>
    internal Envelope[] GetRects()
    {
      // The count is read from the native list on every call, so an empty list yields an empty
      // array.
      int count = NativeMethods.ExtentList_GetCount(handle);
      Envelope[] extents = new Envelope[count];
      for (int i = 0; i < count; i++)
      {
        // Each envelope is created before the native query fills it; with three extents, indices
        // 0, 1 and 2 each get their own envelope.
        extents[i] = new Envelope();
        NativeMethods.ExtentList_QueryExtent(handle, i, extents[i]);
      }
      return extents;
    }

    protected override bool ReleaseHandle()
    {
      // Frees the native list through ExtentList_Release before the base class's release runs.
      NativeMethods.ExtentList_Release(this.handle);
      return base.ReleaseHandle();
    }
  }

}
