using System;
using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.Geometries
{
    /// <summary>
    /// Items kept with their envelopes, found again by an envelope they intersect.
    /// </summary>
    internal class SpatialIndex<T>
    {
        private readonly List<KeyValuePair<Envelope, T>> _entries = new List<KeyValuePair<Envelope, T>>();

        public int Count
        {
            get { return _entries.Count; }
        }

        /// <summary>
        /// An item with an empty or null envelope is never found.
        /// </summary>
        public void Insert(Envelope envelope, T item)
        {
            if (envelope == null || envelope.IsEmpty)
            {
                return;
            }
            _entries.Add(new KeyValuePair<Envelope, T>(new Envelope(envelope), item));
        }

        /// <summary>
        /// The items whose envelopes intersect the extent, in the order they were inserted.
        /// </summary>
        public IEnumerable<T> Query(Envelope extent)
        {
            if (extent == null)
            {
                throw new ArgumentNullException("extent");
            }
            foreach (KeyValuePair<Envelope, T> entry in _entries)
            {
                if (entry.Key.Intersects(extent))
                {
                    yield return entry.Value;
                }
            }
        }

        public void Clear()
        {
            _entries.Clear();
        }
    }
}
