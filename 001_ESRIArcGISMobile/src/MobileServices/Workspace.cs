using System;
using System.Collections.Generic;
using System.IO;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    /// <summary>
    /// A geodatabase workspace the cached layers come from, and the version of it they are read
    /// from and posted to. A workspace without a default version name is not versioned.
    /// </summary>
    public class Workspace
    {
        private string _versionName;

        /// <summary>
        /// The workspace at the index of the mobile cache.
        /// </summary>
        internal Workspace(MobileCache mobileCache, int index)
            : this(NativeMethods.MobileCache_GetWorkspace(mobileCache.NativeHandle, index), index)
        {
            MobileCache = mobileCache;
        }

        /// <summary>
        /// Reads the workspace's description from its native handle.
        /// </summary>
        internal Workspace(IntPtr workspaceHandle, int index)
        {
            Id = index;
            Properties = new Dictionary<string, string>();
            if (workspaceHandle == IntPtr.Zero)
            {
                return;
            }
            Name = NativeMethods.Workspace_GetName(workspaceHandle);
            DefaultVersionName = NativeMethods.Workspace_GetVersionName(workspaceHandle);
            WorkspaceFactoryId = NativeMethods.Workspace_GetWorkspaceFactoryId(workspaceHandle);
            ConnectionString = NativeMethods.Workspace_GetConnectionString(workspaceHandle);
            int count = NativeMethods.Workspace_GetPropertyCount(workspaceHandle);
            for (int i = 0; i < count; i++)
            {
                Properties[NativeMethods.Workspace_GetPropertyName(workspaceHandle, i)] = NativeMethods.Workspace_GetPropertyValue(workspaceHandle, i);
            }
            _versionName = DefaultVersionName;
        }

        /// <summary>
        /// A copy whose version can be changed without changing the original.
        /// </summary>
        internal Workspace(Workspace workspace)
        {
            if (workspace == null)
            {
                throw new ArgumentNullException("workspace");
            }
            MobileCache = workspace.MobileCache;
            Id = workspace.Id;
            Name = workspace.Name;
            DefaultVersionName = workspace.DefaultVersionName;
            WorkspaceFactoryId = workspace.WorkspaceFactoryId;
            ConnectionString = workspace.ConnectionString;
            Properties = new Dictionary<string, string>(workspace.Properties);
            _versionName = workspace._versionName;
        }

        public MobileCache MobileCache { get; private set; }

        /// <summary>
        /// The workspace's position in the cache, as the server numbers it.
        /// </summary>
        public int Id { get; private set; }

        public string Name { get; private set; }

        public string WorkspaceFactoryId { get; private set; }

        public string ConnectionString { get; private set; }

        public IDictionary<string, string> Properties { get; private set; }

        public string DefaultVersionName { get; private set; }

        public bool Versioned
        {
            get { return !string.IsNullOrEmpty(DefaultVersionName); }
        }

        /// <summary>
        /// The version the layers are read from and posted to; the default version at first.
        /// </summary>
        public string VersionName
        {
            get { return _versionName; }
            set { _versionName = string.IsNullOrEmpty(value) ? DefaultVersionName : value; }
        }

        /// <summary>
        /// Writes how a request names the workspace: its id and name.
        /// </summary>
        internal void WriteBinary(BinaryWriter writer)
        {
            if (writer == null)
            {
                throw new ArgumentNullException("writer");
            }
            writer.Write((short)Id);
            writer.Write(Name ?? string.Empty);
        }
    }
}
