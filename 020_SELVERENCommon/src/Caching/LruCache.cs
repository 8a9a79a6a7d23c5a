using System;
using System.Collections.Generic;
using System.Linq;

namespace SELVEREN.Common.Caching
{
    /// <summary>
    /// Cache that evicts the least recently used values first.
    /// </summary>
    /// <typeparam name="TKey">Key.</typeparam>
    /// <typeparam name="TValue">Value</typeparam>
    /// <seealso cref="http://en.wikipedia.org/wiki/Cache_algorithms#LRU"/>
    public class LruCache<TKey, TValue>
    {
        #region Fields (4)

        /// <summary>
        /// Invariant: _cache and _lruList hold the same keys. Each key is listed once in _lruList,
        /// oldest first, and index 0 is the next to be evicted.
        /// </summary>
        private readonly Dictionary<TKey, TValue> _cache;
        private readonly int _maxItems;
        /// <summary>
        /// Promotion and removal scan this list, so each costs time linear in the number of cached
        /// items.
        /// </summary>
        private readonly List<TKey> _lruList;
        private readonly Func<TKey, TValue> _valueCreateFunc;

        #endregion Fields

        #region Constructors (1)

        /// <summary>
        /// Initializes a new instance of the <see cref="LruCache&lt;TKey,TValue&gt;"/> class.
        /// </summary>
        /// <param name="valueCreateFunc">
        /// The function used to create value types if they don't already exist in the cache.
        /// </param>
        /// <param name="maxItems">The maximum items that this cache can hold.</param>
        public LruCache(Func<TKey, TValue> valueCreateFunc, int maxItems)
        {
            if (valueCreateFunc == null)
            {
                throw new ArgumentNullException("valueCreateFunc");
            }
            if (maxItems < 1)
            {
                throw new ArgumentException("The max items must be greater than 0.");
            }
            _valueCreateFunc = valueCreateFunc;
            _maxItems = maxItems;
            _cache = new Dictionary<TKey, TValue>(maxItems);
            _lruList = new List<TKey>(maxItems);
        }

        #endregion Constructors

        #region Methods (9)

        // Public Methods (5) 

        /// <summary>
        /// Adds the values for the corresponding keys in the enumerable of keys from the specified function.
        /// </summary>
        /// <param name="keys">An enumerable of keys.</param>
        /// <param name="valueFunc">A function input that returns the corresponding value for the specified key.</param>
        public void BulkOverride(IEnumerable<TKey> keys, Func<TKey, TValue> valueFunc)
        {

            // valueFunc runs for every key, cached or not. Each insert may evict, so with maxItems
            // 3 and keys a to e, only c, d and e remain.
            foreach (TKey key in keys)
            {
                UpdateCache(key, valueFunc.Invoke(key), !_cache.ContainsKey(key));
            }
        }

        /// <summary>
        /// Gets and promotes an object as most recently used from the cache, using the configured function
        /// to create an instance of <typeparamref name="TValue"/>, if it does not already exist.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <returns>The cached value.</returns>
        public TValue Get(TKey key)
        {
            TValue value;
            var isNewValue = false;

            // On a miss the factory creates and inserts the value; on a hit the key is only
            // promoted. If the factory throws, the cache is left unchanged.
            if (!InternalTryGetValueFromCache(key, out value))
            {
                value = _valueCreateFunc(key);
                isNewValue = true;
            }
            UpdateCache(key, value, isNewValue);

            return value;
        }

        /// <summary>
        /// Overrides the value of the specified cached item.
        /// </summary>
        /// <param name="key">The key to override.</param>
        /// <param name="value">The overrided value.</param>
        public void Override(TKey key, TValue value)
        {
            UpdateCache(key, value, !_cache.ContainsKey(key));
        }

        /// <summary>
        /// Invalidates the item in the cache with the specified key.
        /// </summary>
        /// <param name="key">The key.</param>
        public void Invalidate(TKey key)
        {
            RemoveKeyFromCache(key);
        }

        /// <summary>
        /// Invalidates all items in the cache that match the specified key predicate.
        /// </summary>
        /// <param name="keyPredicate">The key predicate.</param>
        public void Invalidate(Func<TKey, Boolean> keyPredicate)
        {
            // Keys are copied to a list first, because removing entries while enumerating the
            // dictionary's key collection would throw.
            IEnumerable<TKey> keys = _cache.Keys.Where(keyPredicate).ToList();
            foreach (TKey key in keys)
            {
                RemoveKeyFromCache(key);
            }
        }

        /// <summary>
        /// Invalidates all items in the cache.
        /// </summary>
        public void InvalidateAll()
        {
            _cache.Clear();
            _lruList.Clear();
        }

        /// <summary>
        /// Attempts to gets the specified key from the cache. <c>false</c> if the key is not in the cache.
        /// </summary>
        /// <param name="key">The key to get.</param>
        /// <param name="value">Out. The value of the key, if it is in the cache; otherwise the default value of <typeparamref name="TValue"/>.</param>
        /// <returns>True if the value is in the cache; otherwise <c>false</c>. </returns>
        public bool TryGetValue(TKey key, out TValue value)
        {
            // Unlike Get, a hit here does not promote the key, so peeking never changes eviction
            // order.
            return InternalTryGetValueFromCache(key, out value);
        }

        // Private Methods (4) 

        private bool InternalTryGetValueFromCache(TKey key, out TValue value)
        {
            if (_cache.ContainsKey(key))
            {
                value = _cache[key];
                return true;
            }
            value = default(TValue);
            return false;
        }

        private void PromoteKey(TKey key)
        {
            _lruList.RemoveAll(item => Equals(item, key));
            _lruList.Add(key);
        }

        private void RemoveKeyFromCache(TKey key)
        {
            _cache.Remove(key);
            _lruList.RemoveAll(item => Equals(item, key));
        }

        private void TrimCacheIfNeeded()
        {
            // Trimming runs before each insert, so the count never exceeds maxItems. With maxItems
            // 2 holding a and b, adding c first evicts a.
            while (_cache.Count >= _maxItems && _lruList.Count > 0)
            {
                var oldestKey = _lruList[0];
                RemoveKeyFromCache(oldestKey);
            }
        }

        /// <summary>
        /// newValue must be true exactly when key is absent. True for a present key makes Add
        /// throw. False for an absent key inserts it without trimming.
        /// </summary>
        private void UpdateCache(TKey key, TValue value, bool newValue)
        {
            if (newValue)
            {
                TrimCacheIfNeeded();
                _cache.Add(key, value);
            }
            else
            {
                _cache[key] = value;
            }
            PromoteKey(key);
        }

        #endregion Methods
    }
}
