// Stand-in for ESRIMobileCore.dll (the native map renderer and cache engine of ESRI.ArcGIS.Mobile):
// compiled into ESRI.ArcGIS.Mobile in place of its NativeMethods binding classes. This file holds the
// table that turns the stand-in's managed objects into the handles the binding signatures pass.
using System;
using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile
{
    /// <summary>
    /// Handles of the core objects. Every handle given out is a new number that is never used again,
    /// with a count of one; AddRef raises the count and Release lowers it, and at zero the number is
    /// forgotten (the finalizers of the handle classes release from another thread, hence the lock).
    /// </summary>
    internal static class CoreHandles
    {
        private sealed class Entry
        {
            public object Target;
            public int Count;
        }

        private static readonly Dictionary<long, Entry> Table = new Dictionary<long, Entry>();
        private static long _last;

        internal static IntPtr New(object target)
        {
            if (target == null)
            {
                return IntPtr.Zero;
            }
            lock (Table)
            {
                long id = ++_last;
                Table.Add(id, new Entry { Target = target, Count = 1 });
                return new IntPtr(id);
            }
        }

        /// <summary>
        /// The object of the handle; null for zero or for a handle already released.
        /// </summary>
        internal static T Get<T>(IntPtr handle) where T : class
        {
            if (handle == IntPtr.Zero)
            {
                return null;
            }
            lock (Table)
            {
                Entry entry;
                return Table.TryGetValue(handle.ToInt64(), out entry) ? entry.Target as T : null;
            }
        }

        /// <summary>
        /// As Get, but a handle that names no object of the type is a caller's fault.
        /// </summary>
        internal static T Of<T>(IntPtr handle) where T : class
        {
            T target = Get<T>(handle);
            if (target == null)
            {
                throw new ArgumentException("Invalid " + typeof(T).Name + " handle.", "handle");
            }
            return target;
        }

        internal static void AddRef(IntPtr handle)
        {
            lock (Table)
            {
                Entry entry;
                if (Table.TryGetValue(handle.ToInt64(), out entry))
                {
                    entry.Count++;
                }
            }
        }

        internal static void Release(IntPtr handle)
        {
            IDisposable disposable = null;
            lock (Table)
            {
                Entry entry;
                if (handle == IntPtr.Zero || !Table.TryGetValue(handle.ToInt64(), out entry))
                {
                    return;
                }
                if (--entry.Count > 0)
                {
                    return;
                }
                Table.Remove(handle.ToInt64());
                disposable = entry.Target as IDisposable;
            }
            if (disposable != null)
            {
                disposable.Dispose();
            }
        }
    }
}
