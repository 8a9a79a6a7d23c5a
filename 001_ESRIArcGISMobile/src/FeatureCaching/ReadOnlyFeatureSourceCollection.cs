using System;
using System.Collections;
using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    /// <summary>
    /// Represents the collection of FeatureSources in a LocalFeatureDataset as a read only collection.
    /// </summary>
    public sealed class ReadOnlyFeatureSourceCollection : IList<FeatureSource>
    {
        private List<FeatureSource> _innerList;

        internal ReadOnlyFeatureSourceCollection(List<FeatureSource> list)
        {
            // The list is stored as given rather than copied, so later changes the dataset makes
            // to it show through this collection.
            _innerList = list;
        }

        /// <summary>
        /// Gets the FeatureSource with a given name.
        /// </summary>
        /// <remarks>
        /// The FeatureSource returned by this method is the feature source just for reference.
        /// Any changes made to the returned FeatureSource do not chage the state of the 
        /// FeatureSource in the LocalFeatureDataset.
        /// The property returns null if a FeatureSource with the given name does not exist.
        /// </remarks>
        public FeatureSource this[string name]
        {
            get
            {
                foreach (FeatureSource fs in _innerList)
                {
                    // The match ignores case, so "Poles" and "POLES" find the same source; with
                    // duplicate names differing only in case, the first one in list order wins.
                    if (string.Compare(fs.Name, name, true) == 0)
                        return fs;
                }
                // Returning null instead of throwing lets callers test for a missing name, which
                // differs from the integer indexer.
                return null;
            }
        }

        /// <summary>
        /// Copies the elements of the <see cref="ESRI.ArcGIS.Mobile.FeatureCaching.ReadOnlyFeatureSourceCollection"/> to a new array.
        /// </summary>
        /// <returns>An array containing copies of the elements of the ReadOnlyFeatureSourceCollection.</returns>
        public FeatureSource[] ToArray()
        {
            // A new array is returned, so changing its slots does not change this collection,
            // although the FeatureSource objects in it are shared.
            return _innerList.ToArray();
        }

        #region IList<FeatureSource> Members

        void ICollection<FeatureSource>.Add(FeatureSource value)
        {
            // The mutating members are implemented explicitly, so they are hidden from the public
            // surface and throw only when called through the interface.
            throw new NotSupportedException();
        }

        void ICollection<FeatureSource>.Clear()
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Determines whether the collection contains the specified FeatureSource.
        /// </summary>
        /// <param name="item">The FeatureSource to locate in the ReadOnlyFeatureSourceCollection. The value can be null.</param>
        /// <returns>true if item is found in the ReadOnlyFeatureSourceCollection; otherwise, false.</returns>
        public bool Contains(FeatureSource item)
        {
            return _innerList.Contains(item);
        }

        /// <summary>
        /// Determines the index of a specific FeatureSource in the ReadOnlyFeatureSourceCollection.
        /// </summary>
        /// <param name="item">The FeatureSource to locate in the ReadOnlyFeatureSourceCollection.</param>
        /// <returns>The inde xof the item if found in the list; -1 if not found.</returns>
        public int IndexOf(FeatureSource item)
        {
            return _innerList.IndexOf(item);
        }

        void IList<FeatureSource>.Insert(int index, FeatureSource value)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Gets a value indicating whether the ReadOnlyFeatureSourceCollection is read-only.
        /// </summary>
        /// <returns>Boolean indiocating whether the collection is read-only. It always returns true because this is a read-only collection.</returns>
        public bool IsReadOnly
        {
            get { return true; }
        }

        bool ICollection<FeatureSource>.Remove(FeatureSource value)
        {
            throw new NotSupportedException();
        }

        void IList<FeatureSource>.RemoveAt(int index)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Gets the element at the specified index.
        /// </summary>
        public FeatureSource this[int index]
        {
            get
            {
                // An index below zero or at least Count throws ArgumentOutOfRangeException from
                // the underlying list.
                return _innerList[index];
            }
            set
            {
                // The setter must exist to satisfy IList, but it always throws so that the
                // collection stays read-only.
                throw new NotSupportedException();
            }
        }

        #endregion

        #region ICollection<FeatureSource> Members

        /// <summary>
        /// Copies the elements of the <see cref="ESRI.ArcGIS.Mobile.FeatureCaching.ReadOnlyFeatureSourceCollection"/> to an Array,
        /// starting at a particular Array index.
        /// </summary>
        /// <param name="array">The one-dimensional Array that is the destination of the elements copied from ReadOnlyFeatureSourceCollection. The Array must 
        /// have zero-based indexing.</param>
        /// <param name="arrayIndex">The zero-based index in array at which copying begins.</param>
        public void CopyTo(FeatureSource[] array, int arrayIndex)
        {
            // The array must have room for Count elements from arrayIndex; otherwise List.CopyTo
            // throws.
            _innerList.CopyTo(array, arrayIndex);
        }

        /// <summary>
        /// Gets the number of feature source in the collection.
        /// </summary>
        public int Count
        {
            get { return _innerList.Count; }
        }

        #endregion

        #region IEnumerable Members

        /// <summary>
        /// Gets a value indicating whether access to the ReadOnlyFeatureSourceCollection is synchronized (thread safe).
        /// </summary>
        /// <returns>true if access to the ReadOnlyFeatureSourceCollection is synchronized (thread safe); otherwise, false. The default is false.</returns>
        public bool IsSynchronized
        {
            get
            {
                // This forwards to List's ICollection implementation, so it reports the same value
                // as the underlying list.
                return ((ICollection)_innerList).IsSynchronized;
            }
        }

        /// <summary>
        /// Gets a value indicating the object to be used to synchronize access to the ReadOnlyFeatureSourceCollection.
        /// </summary>
        public Object SyncRoot
        {
            get
            {
                // Locking on this object locks the same object as the underlying list, and the
                // dataset shares that list.
                return ((ICollection)_innerList).SyncRoot;
            }
        }

        /// <summary>
        /// Returns an enumerator that iterates through the ReadOnlyFeatureSourceCollection.
        /// </summary>
        public IEnumerator<FeatureSource> GetEnumerator()
        {
            // The boxed List enumerator throws if the dataset changes the list during enumeration.
            return (IEnumerator<FeatureSource>)_innerList.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            // The non-generic path reuses the typed enumerator, so both behave the same.
            return GetEnumerator();
        }

        #endregion
    }

}
