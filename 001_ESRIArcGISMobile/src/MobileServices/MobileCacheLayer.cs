using System;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.MobileServices;
using ESRI.ArcGIS.Mobile.MobileServices.Transactions;
using System.IO;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Represents a layer from a <see cref="MobileCache"/>  connection.
  /// </summary>
  public abstract class MobileCacheLayer: Layer
  {
    #region Constructors

    internal MobileCacheLayer(MobileCache mobileCache, IntPtr layerHandle)
      : base(mobileCache)
    {
      // A zero handle marks the layer as closed, and members that read native data throw
      // ObjectDisposedException.
      this.NativeHandle = layerHandle;

      Name = NativeMethods.Layer_GetName(layerHandle);
      Transparency = NativeMethods.Layer_GetTransparency(layerHandle);
    }

    #endregion

    /// <summary>
    /// Gets the MobileCache that owns this layer. 
    /// </summary>
    public MobileCache MobileCache 
    {
      get { return DataSource as MobileCache; }
    }

    IntPtr nativeHandle;
    internal IntPtr NativeHandle
    {
      get { return nativeHandle; }
      private set { nativeHandle = value; }
    }

    /// <summary>
    /// Gets a value indicating whether the layer is visible by default.
    /// </summary>
    public bool DefaultVisibility
    {
      get
      {
        if (this.NativeHandle == IntPtr.Zero)
        {
          throw new ObjectDisposedException("MobileCacheLayer");
        }
        return NativeMethods.Layer_GetDefaultVibility(NativeHandle);
      }
    }

    /// <summary>
    /// Gets this layers unique ID.
    /// </summary>
    /// <returns>This layer's ID within its containing document.</returns>
    public int Id
    {
      get
      {
        if (this.NativeHandle == IntPtr.Zero)
        {
          throw new ObjectDisposedException("MobileCacheLayer");
        }
        return NativeMethods.Layer_GetID(NativeHandle);
      }
    }

    #region Events

    EventHandler dataSynchronizationStarted;
    internal event EventHandler DataSynchronizationStarted
    {
      add { dataSynchronizationStarted += value; }
      remove { dataSynchronizationStarted -= value; }
    }

    EventHandler dataSynchronizationFinished;
    internal event EventHandler DataSynchronizationFinished
    {
      add { dataSynchronizationFinished += value; }
      remove { dataSynchronizationFinished -= value; }
    }

    internal void OnDataSynchronizationStarted()
    {
      if (dataSynchronizationStarted == null)
      {
        return;
      }
      dataSynchronizationStarted(this, EventArgs.Empty);
    }

    internal void OnDataSynchronizationFinished()
    {
      if (dataSynchronizationFinished == null)
      {
        return;
      }
      dataSynchronizationFinished(this, EventArgs.Empty);
    }

    #endregion

    /// <summary>
    /// Closes the layer.
    /// </summary>
    internal void Close()
    {
      // Closing handlers run while the handle is still valid, before it is cleared.
      OnClosing();

      NativeHandle = IntPtr.Zero;
    }

    internal virtual void WriteRequestHeader(System.IO.BinaryWriter binaryWriter)
    {
      // The id is written as a 16-bit value, so ids above Int16.MaxValue are truncated.
      binaryWriter.Write((short)this.Id);
    }

    #region Workspace

    int ServerWorkspaceId
    {
      get
      {
        if (this.NativeHandle == IntPtr.Zero)
        {
          throw new ObjectDisposedException("MobileCacheLayer");
        }
        return NativeMethods.Layer_GetWorkspaceID(this.NativeHandle);
      }
    }

    Workspace _workspace;
    /// <summary>
    /// Gets the workspace that references the data for this layer.
    /// </summary>
    public Workspace Workspace
    {
      get
      {
        if (this.NativeHandle == IntPtr.Zero)
        {
          throw new ObjectDisposedException("MobileCacheLayer");
        }
        // The workspace is created once and takes the layer's version name at that time.
        if (_workspace == null)
        {
          _workspace = new Workspace(this.MobileCache, ServerWorkspaceId);
          _workspace.VersionName = this.VersionName;
        }
        return _workspace;
      }
    }

    #endregion
    
    #region Editing

    EditingType EditingType
    {
      get
      {
        if (this.NativeHandle == IntPtr.Zero)
        {
          throw new ObjectDisposedException("MobileCacheLayer");
        }
        return (EditingType)NativeMethods.Layer_GetEditingType(this.NativeHandle);
      }
    }

    internal bool Editable
    {
      get { return (this.EditingType & EditingType.Attributes) > 0; }
    }

    internal bool GeometryEditable
    {
      get { return (this.EditingType & EditingType.Geometry) > 0; }
    }

    /// <summary>
    /// Gets a value indicating whether the layer can create new geometries.
    /// </summary>
    public bool AllowNew
    {
      // Creating features requires both attribute and geometry editing rights.
      get { return (this.EditingType & EditingType.Attributes) > 0 &&  this.GeometryEditable; }
    }

    /// <summary>
    /// Gets a value indicating whether the layer features' values are editable.
    /// </summary>
    public bool AllowModify
    {
      get { return (this.EditingType & EditingType.Attributes) > 0; }
    }

    #endregion

    #region Versioning
    /// <summary>
    /// Gets a value indicating whether the layer exists within a geodatabase that supports versioning.
    /// </summary>
    public bool IsVersioned
    {
      get
      {
        if (this.NativeHandle == IntPtr.Zero)
        {
          throw new ObjectDisposedException("MobileCacheLayer");
        }
        return NativeMethods.Layer_GetIsVersioned(this.NativeHandle);
      }
    }

    /// <summary>
    /// Gets a value indicating whether there are edits associated with the <see cref="VersionName"/>.
    /// </summary>
    public virtual bool HasEdits
    {
      get
      {
        return false;
      }
    }

    /// <summary>
    /// Gets the version for the data in this layer.
    /// </summary>
    /// <remarks>This value can safely change when the layer isn't editable (<see cref="AllowModify" /> is false).
    /// This value can't change when the date contains edits (<see cref="HasEdits" /> is true).</remarks>
    public string VersionName
    {
      get 
      {
        if (this.NativeHandle == IntPtr.Zero)
        {
          throw new ObjectDisposedException("MobileCacheLayer");
        }
        return NativeMethods.Layer_GetVersionName(this.NativeHandle);
      }
      private set
      {
        if (this.NativeHandle == IntPtr.Zero)
        {
          throw new ObjectDisposedException("MobileCacheLayer");
        }
        // The workspace is updated first, so it stays in step with the native version name.
        this.Workspace.VersionName = value;
        NativeMethods.Layer_SetVersionName(this.NativeHandle, value);
      }
    }

    /// <summary>
    /// Uses the default version for the layer for caching and editing.
    /// </summary>
    /// <remarks>Layers without <see cref="AllowModify"/> don't need to change the version.
    /// Layers with edits (<see cref="HasEdits"/> is true) can't change the version using this method.
    /// If the version must change, first <see cref="MobileCache.PostData()"/> or <see cref="MobileCache.UndoData"/> the edits. 
    /// </remarks>
    public void RestoreDefaultVersionName()
    {
      // Non-editable layers return without doing anything, even when the workspace is not
      // versioned.
      if (!this.Editable)
      {
        return;
      }
      if (!this.Workspace.Versioned)
      {
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_WorkSpaceIsNotVersioned);
      }
      if (this.HasEdits)
      {
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_CannotChangeVersion);
      }
      // Nothing is removed when the version is already the default, so the cache is kept.
      if (VersionName == Workspace.DefaultVersionName)
      {
        return;
      }

      // Cached data from the old version is removed before switching to the default.
      this.MobileCache.RemoveData(this.MobileCache.GetExtent(), this);
      VersionName = Workspace.DefaultVersionName;
    }

    /// <summary>
    /// Refreshes the displayed data to display the specified version.
    /// </summary>
    /// <param name="targetVersionName">The name of the version to use.</param>
    /// <remarks>Use this method for version changes or when the original version has been deleted.
    /// This method removes any cached data and can't be undone.</remarks>
    public virtual void ChangeVersionName(string targetVersionName)
    {
      if (string.IsNullOrEmpty(targetVersionName))
      {
        throw new ArgumentNullException("targetVersionName");
      }
      if (!Workspace.Versioned)
      {
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_WorkSpaceIsNotVersioned);
      }
      if (this.HasEdits)
      {
        throw new InvalidOperationException(Properties.Resources.InvalidOperationException_CannotChangeVersion);
      }

      // Here the version changes first and the cache is removed afterwards, so the cleared data
      // belongs to the new version name.
      VersionName = targetVersionName;
      this.MobileCache.RemoveData(this.MobileCache.GetExtent(), this);
    }
    #endregion

    #region Extent

    Envelope _extent;
    /// <summary>
    /// Get the current calculated extent for this layer.
    /// </summary>
    /// <returns>The layer's extent.</returns>
    public override Envelope GetExtent()
    {
      if (this.NativeHandle == IntPtr.Zero)
      {
        throw new ObjectDisposedException("MobileCacheLayer");
      }
      // The extent is read from the native layer once and cached for the life of the object.
      if (_extent == null)
      {
        _extent = new Envelope();
        NativeMethods.Layer_QueryExtent(this.NativeHandle, _extent);
      }

      return _extent;
    }

    #endregion

    #region Data Control

    /// <summary>
    /// Removes locally cached data to free space on the device.
    /// </summary>
    /// <param name="extent">The <see cref="Envelope"/> enclosing the data to remove.</param>
    /// <returns>Exception if error; otherwise, null.</returns>
    /// <remarks>This can result in deleting cached layers, and refreshing all the remaining layers in the region covered by <paramref name="extent"/>.</remarks>
    public abstract Exception RemoveData(ESRI.ArcGIS.Mobile.Geometries.Envelope extent);
    #endregion
  }
}
