using System;
using System.Collections.Generic;
using System.Collections;

namespace ESRI.ArcGIS.Mobile
{
    /// <summary>
    /// Provides an read only LayerCollection.
    /// </summary>
    public sealed class ReadOnlyLayerCollection : IList<Layer>
    {
        /// <summary>
        /// The list is held by reference, not copied, so layers the owner adds or removes show up
        /// in this view.
        /// </summary>
        private List<Layer> m_innerList;

        internal ReadOnlyLayerCollection(List<Layer> list)
        {
            m_innerList = list;
        }

        /// <summary>
        /// Gets the layer at the specified index.
        /// </summary>
        /// <param name="index"> The index of the <see cref="Layer"/> to get. </param>
        /// <value>
        /// A <see cref="Layer"/> in the collection at the specified index.
        /// </value>
        /// <exception cref="ArgumentOutOfRangeException">
        ///   <para> <paramref name="index"/> is greater than or equal to <see cref="Count"/>.</para>
        /// </exception>
        public Layer this[int index]
        {
            get { return m_innerList[index]; }
            // The setter exists only because IList<Layer> requires it; the collection never
            // accepts a replacement.
            set { throw new NotSupportedException(); }
        }

        /// <summary>
        /// Gets the layer with the specified name.
        /// </summary>
        /// <value>
        /// A <see cref="Layer"/> in the collection with the specified name.
        /// </value>
        public Layer this[string name]
        {
            get
            {
                // The name match ignores case and uses the current culture. The first match in
                // list order wins, and null comes back when nothing matches instead of an
                // exception.
                foreach(Layer item in m_innerList)
                {
                    if(string.Compare(item.Name, name, true) == 0)
                    {
                        return item;
                    }
                }

                return null;
            }
        }

        /// <summary>
        /// Returns a Layer[] containing all the elements in the collection in proper sequence.
        /// </summary>
        public Layer[] ToArray()
        {
            // Returns a new array, so changing it leaves the collection as it is.
            return m_innerList.ToArray();
        }

        /// <summary>
        /// Mutating members are explicit interface implementations, which keeps them off the public
        /// surface. Through IList&lt;Layer&gt; every one of them throws NotSupportedException.
        /// </summary>
        void ICollection<Layer>.Add(Layer value)
        {
            throw new NotSupportedException();
        }

        void ICollection<Layer>.Clear()
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Determines whether an element is in the collection.
        /// </summary>
        /// <param name="item">
        /// The <see cref="Layer"/> to locate in the collection. The element to locate can be <see langword="null"/>.
        /// </param>
        /// <returns>
        ///   <see cref="true"/> if value is found in the collection; otherwise, <see cref="false"/>.
        /// </returns>
        public bool Contains(Layer item)
        {
            return m_innerList.Contains(item);
        }

        /// <summary>
        /// Searches for the specified <see cref="Layer"/> and returns the zero-based index of the first occurrence within the collection.
        /// </summary>
        /// <param name="item">The <see cref="Layer"/> object to locate in the collection. The element to locate can be <see langword="null"/>.</param>
        /// <returns>
        /// The zero-based index of the first occurrence of value within the entire collection, if found; otherwise, -1.
        /// </returns>
        public int IndexOf(Layer item)
        {
            return m_innerList.IndexOf(item);
        }

        void IList<Layer>.Insert(int index, Layer value)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Gets a value indicating whether the collection is read-only.
        /// </summary>
        /// <returns>
        ///   <see cref="true"/> always.
        /// </returns>
        public bool IsReadOnly
        {
            get { return true; }
        }

        bool ICollection<Layer>.Remove(Layer value)
        {
            throw new NotSupportedException();
        }

        void IList<Layer>.RemoveAt(int index)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Copies the entire collection to a compatible one-dimensional <see cref="T:System.Array">Array</see>, starting at the specified index of the target array.
        /// </summary>
        /// <param name="array"> The one-dimensional <see cref="T:System.Array">Array</see> that is the destination of the elements copied from collection. The <see cref="T:System.Array">Array</see> must have zero-based indexing.</param>
        /// <param name="arrayIndex"> The zero-based index in array at which to begin copying.</param>
        /// <exception cref="System.ArgumentNullException">
        ///   <para> <paramref name="array"/> is <see langword="null"/>.</para>
        /// </exception>
        /// <exception cref="System.ArgumentOutOfRangeException">
        ///   <para> <paramref name="arrayIndex"/> is less than zero.</para>
        /// </exception>
        public void CopyTo(Layer[] array, int arrayIndex)
        {
            m_innerList.CopyTo(array, arrayIndex);
        }

        /// <summary>
        /// Gets the number of elements contained in the collection.
        /// </summary>
        /// <returns>
        /// The number of elements contained in the collection.
        /// </returns>
        public int Count
        {
            get { return m_innerList.Count; }
        }

        /// <summary>
        /// Gets a value indicating whether access to the collection is synchronized.
        /// </summary>
        public bool IsSynchronized
        {
            // Forwards to the inner List<Layer>, which reports false.
            get { return ((ICollection)m_innerList).IsSynchronized; }
        }

        /// <summary>
        /// Gets an object that can be used to synchronize access to the collection.
        /// </summary>
        public object SyncRoot
        {
            get { return ((ICollection)m_innerList).SyncRoot; }
        }

        /// <summary>
        /// Returns an enumerator that iterates through a collection.
        /// </summary>
        /// <returns>
        ///   <see cref="T:System.Collections.IEnumerator">IEnumerator</see> that can be used to iterate through the collection.
        /// </returns>
        public IEnumerator<Layer> GetEnumerator()
        {
            // List<T>.Enumerator is a struct, and this cast boxes it. It throws
            // InvalidOperationException if the owner changes the list during enumeration.
            return (IEnumerator<Layer>)m_innerList.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
