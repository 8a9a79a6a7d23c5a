using System;

using SELVEREN.Common.Data.SqlCe;

namespace SELVEREN.Common.Data
{
    /// <summary>
    /// Provides low level access to a data repository or "container".
    /// This can include accessing the underlying storage medium and obtaining schema version information.
    /// </summary>
    /// <typeparam name="T">The underlying data storage object type.</typeparam>
    public interface IDataContainer<T> : IDisposable
    {
        /// <summary>
        /// Callers should check this before touching Storage.
        /// </summary>
        bool IsOpen { get; }
        string Path { get; }
        T Storage { get; }
        /// <summary>
        /// Reports whether Update has anything to apply to the stored schema.
        /// </summary>
        bool CanUpdate();
        void Close();
        ProjectVersionInfo GetProjectVersionInfo();
        void Open();
        void Update();
    }
}
