/*
 * Wraps a Dictionary so that writes made through its own indexer, Add, Clear and Remove raise
 * CollectionChanged. When the entry count changes, they also raise PropertyChanged for "Count",
 * which lets a bound view track the contents. Each mutator calls the base dictionary first and
 * only then fires events, so handlers see the updated state. These members hide the base ones
 * rather than override them, so writes made through a Dictionary or IDictionary reference go to
 * the base members and raise nothing.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Security.Permissions;
using System.Windows;
using System.Windows.Controls;

namespace SELVEREN.Aspect.Desktop.ArcGIS
{
    /// <summary>
    /// Dictionary with notification mechanism, primarily to be used with DataBinding.
    /// Property name of the collection in DataBinding itself, not w/in the actual collection.
    /// </summary>
    public class ObservableDictionary<TKey, TValue> : Dictionary<TKey, TValue>, INotifyPropertyChanged,
                                          INotifyCollectionChanged
    {
        public ObservableDictionary()
        {
        }

        public ObservableDictionary(int capacity) : base(capacity)
        {
        }

        public ObservableDictionary(IEqualityComparer<TKey> comparer) : base(comparer)
        {
        }

        public ObservableDictionary(IDictionary<TKey, TValue> dictionary) : base(dictionary)
        {
        }

        public ObservableDictionary(int capacity, IEqualityComparer<TKey> comparer) : base(capacity, comparer)
        {
        }

        public ObservableDictionary(IDictionary<TKey, TValue> dictionary, IEqualityComparer<TKey> comparer)
            : base(dictionary, comparer)
        {
        }

        /// <summary>
        /// Hides the base indexer; reads pass straight through and raise no events.
        /// </summary>
        public new TValue this[TKey key]
        {
            get { return base[key]; }
            set
            {
                TValue refT;
                // Looks up the key before writing so the setter can tell a replace from an insert;
                // when the key is absent refT is default(TValue), and oldItem is then unused.
                bool replacing = TryGetValue(key, out refT);
                var oldItem = new KeyValuePair<TKey, TValue>(key, refT);

                base[key] = value;
                var newItem = new KeyValuePair<TKey, TValue>(key, value);

                // A replace leaves the entry count unchanged, so only the insert branch raises a
                // Count change.
                if (replacing)
                {
                    // The index is the key's position in the Keys enumeration, found by copying
                    // all keys to a list, so each write costs time linear in the dictionary size.
                    OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Replace,
                                                                             newItem, oldItem,
                                                                             Keys.ToList().IndexOf(key)));
                }
                else
                {
                    OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, newItem,
                                                                             Keys.ToList().IndexOf(key)));
                    NotifyPropertyChanged(new PropertyChangedEventArgs("Count"));
                }
            }
        }

        public event NotifyCollectionChangedEventHandler CollectionChanged;
        public event PropertyChangedEventHandler PropertyChanged;

        public new void Add(TKey key, TValue value)
        {
            // Unlike Dictionary.Add, a duplicate key is ignored silently: nothing is stored, no
            // exception is thrown and no event fires.
            if (!ContainsKey(key))
            {
                var item = new KeyValuePair<TKey, TValue>(key, value);
                base.Add(key, value);

                OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, item,
                                                                         Keys.ToList().IndexOf(key)));
                NotifyPropertyChanged(new PropertyChangedEventArgs("Count"));
            }
        }

        public new void Clear()
        {
            base.Clear();
            // Reset tells listeners to reread the whole collection; both it and the Count change
            // are raised even when the dictionary was already empty.
            OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
            NotifyPropertyChanged(new PropertyChangedEventArgs("Count"));
        }

        public new bool Remove(TKey key)
        {
            TValue refT;
            // A missing key returns false without raising any event.
            if (TryGetValue(key, out refT))
            {
                var item = new KeyValuePair<TKey, TValue>(key, this[key]);
                bool wasRemoved = base.Remove(key);

                OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, item,
                                                                         Keys.ToList().IndexOf(key)));
                NotifyPropertyChanged(new PropertyChangedEventArgs("Count"));

                return wasRemoved;
            }

            return false;
        }

        /// <summary>
        /// With no subscribers the call does nothing; it is protected virtual so a subclass can add
        /// to or suppress notifications.
        /// </summary>
        protected virtual void NotifyPropertyChanged(PropertyChangedEventArgs e)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, e);
            }
        }

        /// <summary>
        /// Raised synchronously on the calling thread, after the base dictionary has already
        /// changed.
        /// </summary>
        protected virtual void OnCollectionChanged(NotifyCollectionChangedEventArgs e)
        {
            if (CollectionChanged != null)
            {
                CollectionChanged(this, e);
            }
        }
    }
}
