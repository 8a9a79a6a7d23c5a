using System;
using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    /// <summary>
    /// <P>
    /// Read only collection of feature layers.
    /// </P>
    /// </summary>
    public sealed class ReadOnlyFeatureLayerCollection : IList<FeatureLayer>
    {
        /// <summary>
        /// The list passed in is wrapped, not copied, so changes its owner makes show through this
        /// collection.
        /// </summary>
        private List<FeatureLayer> m_innerList;

        internal ReadOnlyFeatureLayerCollection(List<FeatureLayer> list)
        {
            m_innerList = list;
        }
        
        #region IFeatureLayerCollection Members
        /// <summary>
        /// <P>
        /// Gets the <see cref="T:ESRI.ArcGIS.Mobile.MobileServices.FeatureLayer"></see> in the collection with the given name (caption). 
        /// </P>
        /// </summary>
        /// <param name="name">Name of the feature layer in the collection.</param>
        public FeatureLayer this[string name]
        {
            get
            {
                // Case-insensitive linear scan by Name, using the current culture. With duplicate
                // names the first match wins. An unknown name returns null rather than throwing.
                foreach (FeatureLayer layer in m_innerList)
                    if (String.Compare(layer.Name, name, true) == 0)
                        return layer;

                return null;
            }
        }

        /// <summary>
        /// <P>
        /// Gets an array containing the <see cref="T:ESRI.ArcGIS.Mobile.FeatureLayer"></see>s in the collection. 
        /// </P>
        /// </summary>
        /// <returns>Array of feature layers in the collection.</returns>
        public FeatureLayer[] ToArray()
        {
            // The array is new on each call, so changing it does not change the collection.
            return m_innerList.ToArray();
        }

        #endregion

        #region ICollection<FeatureLayer> Members

        /// <summary>
        /// The mutating members are explicit interface implementations that always throw
        /// NotSupportedException. They are hidden on the class type and reachable only through an
        /// ICollection or IList reference.
        /// </summary>
        void ICollection<FeatureLayer>.Add(FeatureLayer value)
        {
            throw new NotSupportedException();
        }

        void ICollection<FeatureLayer>.Clear()
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Determines whether the <see cref="T:ESRI.ArcGIS.Mobile.ReadOnlyFeatureLayerCollection"></see> contains a specific 
        /// item.
        /// </summary>
        /// <param name="item">The item to locate in the <see cref="T:ESRI.ArcGIS.Mobile.ReadOnlyFeatureLayerCollection"></see>.</param>
        /// <returns>true if the <see cref="T:ESRI.ArcGIS.Mobile.ReadOnlyFeatureLayerCollection"></see> contains the value; otherwise, false.</returns>
        public bool Contains(FeatureLayer item)
        {
            return m_innerList.Contains(item);
        }
        #endregion

        #region IList<FeatureLayer> Members

        /// <summary>
        /// Determines the index of a specific item in the <see cref="T:ESRI.ArcGIS.Mobile.ReadOnlyFeatureLayerCollection"></see>.
        /// </summary>
        /// <param name="item">The item to locate in the <see cref="T:ESRI.ArcGIS.Mobile.ReadOnlyFeatureLayerCollection"></see>.</param>
        /// <returns>The index of value if found in the list; otherwise, -1.</returns>
        public int IndexOf(FeatureLayer item)
        {
            // Uses the default equality of FeatureLayer and returns -1 when the item is absent.
            return m_innerList.IndexOf(item);
        }

        void IList<FeatureLayer>.Insert(int index, FeatureLayer value)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Gets a value indicating whether the collection is read-only. Always true.
        /// </summary>
        public bool IsReadOnly
        {
            // ICollection consumers check this before calling Add or Remove, which throw here.
            get { return true; }
        }

        bool ICollection<FeatureLayer>.Remove(FeatureLayer value)
        {
            throw new NotSupportedException();
        }

        void IList<FeatureLayer>.RemoveAt(int index)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Gets the <see cref="T:ESRI.ArcGIS.Mobile.FeatureLayer"></see> at the specified index.
        /// </summary>
        /// <param name="index">The zero-based index of the <see cref="T:ESRI.ArcGIS.Mobile.FeatureLayer"></see> to get.</param>
        public FeatureLayer this[int index]
        {
            get
            {
                // An index outside 0..Count-1 throws from the inner List.
                return m_innerList[index];
            }
            // The setter must exist for IList, but it always throws.
            set
            {
                throw new NotSupportedException();
            }
        }
        #endregion

        #region ICollection Members

        /// <summary>
        /// Copies the elements of the <see cref="T:ESRI.ArcGIS.Mobile.ReadOnlyFeatureLayerCollection"></see> to a one-dimensional Array instance at the
        /// specified index.
        /// </summary>
        /// <param name="array">The one-dimensional Array that is the destination of the elements copied from 
        /// <see cref="T:ESRI.ArcGIS.Mobile.ReadOnlyFeatureLayerCollection"></see>. The Array must have 
        /// zero-based indexing.</param>
        /// <param name="arrayIndex">The zero-based index in array at which copying begins.</param>
        public void CopyTo(FeatureLayer[] array, int arrayIndex)
        {
            m_innerList.CopyTo(array, arrayIndex);
        }

        /// <summary>
        /// <P>
        /// Gets the number of feature layers in the collection.
        /// </P>
        /// </summary>
        public int Count
        {
            get
            {
                return m_innerList.Count;
            }
        }

        /// <summary>
        /// Gets a value indicating whether access to the <see cref="T:ESRI.ArcGIS.Mobile.ReadOnlyFeatureLayerCollection"></see> is synchronized (thread-safe).
        /// </summary>
        public bool IsSynchronized
        {
            get { return ((System.Collections.ICollection)m_innerList).IsSynchronized; }
        }

        /// <summary>
        /// Gets an object that can be used to synchronize access to the <see cref="T:ESRI.ArcGIS.Mobile.ReadOnlyFeatureLayerCollection"></see>.
        /// </summary>
        public object SyncRoot
        {
            // Locking on this object coordinates with any code that locks the wrapped list's
            // SyncRoot.
            get { return ((System.Collections.ICollection)m_innerList).SyncRoot; }
        }

        #endregion

        #region IEnumerable<FeatureLayer> Members
        /// <summary>
        /// Returns an enumerator that iterates through the
        /// <see cref="T:ESRI.ArcGIS.Mobile.ReadOnlyFeatureLayerCollection"></see>
        /// </summary>
        /// <returns>An enumerator over the feature layers in the collection.</returns>
        public IEnumerator<FeatureLayer> GetEnumerator()
        {
            // This is the inner List's enumerator, so if the owner changes the list during
            // enumeration, MoveNext throws InvalidOperationException.
            return m_innerList.GetEnumerator();
        }

        #endregion

        #region IEnumerable Members

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        #endregion
    }
}
