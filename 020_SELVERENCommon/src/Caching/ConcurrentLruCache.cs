using System;
using System.Collections.Generic;
using System.Linq;

namespace SELVEREN.Common.Caching
{
    /// <summary>
    /// An item cache with the ability to create items
    /// when they are missing from cache.
    /// </summary>
    /// <typeparam name="TKey">The cache key.</typeparam>
    /// <typeparam name="TValue">The item being cached.</typeparam>
    public class ConcurrentLruCache<TKey, TValue>
    {
        /// <summary>
        /// _cache holds the values and _lruList holds the use order, oldest at index 0. Both must
        /// hold the same keys, so change them only together under _cacheLock.
        /// </summary>
        private readonly Dictionary<TKey, TValue> _cache;
        private readonly object _cacheLock = new object();
        private readonly int _maxItems;
        private readonly List<TKey> _lruList;
        private readonly Func<TKey, TValue> _valueCreateFunc;

        /// <summary>
        /// Initializes a new instance of the <see cref="ConcurrentLruCache{TKey,TValue}"/> class.
        /// </summary>
        /// <param name="valueCreateFunc">The value create func.</param>
        /// <param name="maxItems">The max items.</param>
        /// <exception cref="ArgumentNullException">Thrown when value create func is null.</exception>
        /// <exception cref="ArgumentException">Thrown when maxItems is less than 1.</exception>
        public ConcurrentLruCache(Func<TKey, TValue> valueCreateFunc, int maxItems)
        {
            if(valueCreateFunc == null)
            {
                throw new ArgumentNullException("valueCreateFunc");
            }

            if(maxItems < 1)
            {
                throw new ArgumentException("The max items must be greater than 0.");
            }

            _valueCreateFunc = valueCreateFunc;
            _maxItems = maxItems;
            _cache = new Dictionary<TKey, TValue>(maxItems);
            _lruList = new List<TKey>(maxItems);
        }

        /// <summary>
        /// Gets the specified key.
        /// </summary>
        /// <param name="key">The key to get from the cache.</param>
        /// <returns>The item from cache.</returns>
        public TValue Get(TKey key)
        {
            // The create function runs while the lock is held, so a slow factory blocks every
            // other caller, and a key is never created twice at the same time.
            lock (_cacheLock)
            {
                var valueCreated = false;
                TValue value;
                if (!InternalTryGetValueFromCache(key, out value))
                {
                    value = _valueCreateFunc(key);
                    valueCreated = true;
                }

                UpdateCache(key, value, valueCreated);

                return value;
            }
        }

        public void Override(TKey key, TValue value)
        {
            lock (_cacheLock)
            {
                // An existing key is updated in place and promoted; a new key may evict the least
                // recently used entry first.
                UpdateCache(key, value, !_cache.ContainsKey(key));
            }
        }

        /// <summary>
        /// Invalidates the cache for an item with the given key.
        /// </summary>
        /// <param name="key">The key.</param>
        public void Invalidate(TKey key)
        {
            lock (_cacheLock)
            {
                RemoveKeyFromCache(key);
            }
        }

        /// <summary>
        /// Invalidates the cache for any items that match the specified predicate.
        /// </summary>
        /// <param name="keyPredicate">The key predicate.</param>
        public void Invalidate(Func<TKey, bool> keyPredicate)
        {
            lock(_cacheLock)
            {
                // Keys are copied with ToList before removal because removing entries while
                // enumerating the dictionary would throw.
                var keysToRemove = _cache.Keys.Where(keyPredicate).ToList();
                foreach (var key in keysToRemove)
                {
                    RemoveKeyFromCache(key);
                }
            }
        }

        /// <summary>
        /// Clears/invalidates the entire cache.
        /// </summary>
        public void InvalidateAll()
        {
            lock (_cacheLock)
            {
                _cache.Clear();
                _lruList.Clear();
            }
        }

        /// <summary>
        /// Tries to get a value from the cache.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="value">The value.</param>
        /// <returns>True if value retrieved from cache; false otherwise.</returns>
        public bool TryGetValue(TKey key, out TValue value)
        {
            lock (_cacheLock)
            {
                // A lookup through this method does not promote the key, so a hit here does not
                // protect it from eviction.
                return InternalTryGetValueFromCache(key, out value);
            }
        }

        /// <summary>
        /// Tries to get a value from the cache.
        /// expect lock to be already held.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="value">The value.</param>
        /// <returns>True if value retrieved from cache; false otherwise.</returns>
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

        /// <summary>
        /// Promotes a key to the head of LRU since it was referenced.
        /// expects lock to already be held.
        /// </summary>
        /// <param name="key"></param>
        private void PromoteKey(TKey key)
        {
            // RemoveAll scans the whole list, so each access costs O(n) in the number of cached
            // items.
            _lruList.RemoveAll(item => Equals(item, key));
            _lruList.Add(key);
        }

        /// <summary>
        /// Removes an item from the cache.
        /// expect lock to be already held.
        /// </summary>
        /// <param name="key">The key.</param>
        private void RemoveKeyFromCache(TKey key)
        {
            _cache.Remove(key);
            _lruList.RemoveAll(item => Equals(item, key));
        }

        /// <summary>
        /// Trims the cache of items to make room for new ones.
        /// expect lock to already be held.
        /// </summary>
        private void TrimCacheIfNeeded()
        {
            // Trimming runs before an insert while Count >= max, so after the add the count is at
            // most max. For example, with max 3 and 3 items, one is evicted and then the new one
            // goes in.
            while (_cache.Count >= _maxItems && _lruList.Count > 0)
            {
                var key = _lruList[0];
                RemoveKeyFromCache(key);
            }
        }

        /// <summary>
        /// Updates the cache.  If true, a new item, trim the cache before adding the new one.
        /// expect lock to already be held.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="value">The value.</param>
        /// <param name="newValue">True if a new value.</param>
        private void UpdateCache(TKey key, TValue value, bool newValue)
        {
            if (newValue)
            {
                // Trimming comes before the add, so the key being added can never be evicted by
                // its own insert.
                TrimCacheIfNeeded();
                _cache.Add(key, value);
            }
            else
            {
                _cache[key] = value;
            }
            PromoteKey(key);
        }

        /// <summary>
        /// valueFunc runs under the lock once for each key; a key that repeats is simply updated
        /// again.
        /// </summary>
        public void BulkOverride(IEnumerable<TKey> keys, Func<TKey, TValue> valueFunc)
        {
            lock (_cacheLock)
            {
                foreach (var key in keys)
                {
                    UpdateCache(key, valueFunc(key), !_cache.ContainsKey(key));
                }
            }
        }
    }
}
