/*
 * Keeps key-value pairs that expire a fixed number of seconds after they are stored, never less
 * than ten. Entries are wrapped with their expiry time and held in a LazyConcurrentDictionary.
 * Expired entries are purged lazily whenever Add, ContainsKey, GetOrAdd, TryGetValue, Contains,
 * Count, the indexer getter or enumeration is called, not by a timer. An optional callback
 * receives each value as it expires.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.Caching;

using Web.Util.Cache;

namespace WebLinkCommon
{
    /// <summary>
    /// this is a dictionary with records that expire. It's designed to be threadsafe.
    /// </summary>
    public class ExpiringCache<Key, Value> : IDictionary<Key, Value>
    {
        private Action<Value> m_removeAction;
        /// <summary>
        /// The lifetime given to new entries. SetCacheSeconds raises anything below 10 to 10, so
        /// for example 3 becomes 10.
        /// </summary>
        private int m_cacheSeconds = 10;

        private class CachedItem
        {
            DateTime m_Expires;
            int m_cacheSeconds = 10;
            public CachedItem(int seconds)
            {
                // The expiry is fixed at creation from the local clock, so reading an entry never
                // extends its life. With 30 seconds, an entry stored at time t counts as expired
                // once the clock passes t + 30.
                m_cacheSeconds = Math.Max(seconds, 10);
                m_Expires = DateTime.Now.AddSeconds(m_cacheSeconds);
            }
            public bool Expired()
            {
                return (m_Expires < DateTime.Now);
            }
        }

        private class CachedObject<T> : CachedItem
        {
            public readonly T LFObj;

            public CachedObject(T Entry, int seconds)
                : base(seconds)
            {
                LFObj = Entry;
            }
        }

        private LazyConcurrentDictionary<Key, CachedObject<Value>> cache = new LazyConcurrentDictionary<Key, CachedObject<Value>>();

        public ExpiringCache()
        {
        }

        public ExpiringCache(int cacheSeconds) {
            SetCacheSeconds(cacheSeconds);
        }

        public ExpiringCache(int cacheSeconds, System.Action<Value> removeAction) : this(cacheSeconds) {
            m_removeAction = removeAction;
        }

        private void RemoveExpiredItems()
        {
            // Materialised with ToList before any removal, so the dictionary is not changed while
            // it is being enumerated.
            var expiredEntries = cache
                .Where(entry => entry.Value.Expired())
                .Select(entry => new KeyValuePair<Key, Value>(entry.Key, entry.Value.LFObj))
                .ToList();

            if (expiredEntries.Count > 0)
            {
                if (m_removeAction == null)
                {
                    foreach (var entry in expiredEntries)
                    {
                        // remove the item
                        this.cache.Remove(entry.Key);
                    }
                }
                else
                {
                    // Each expired value goes to the callback before removal. An exception from
                    // the callback is swallowed, so the remaining entries are still removed.
                    foreach (var entry in expiredEntries)
                    {
                        // notify that we are removing the object
                        try { m_removeAction(entry.Value); }
                        catch
                        { }

                        // remove the item
                        this.cache.Remove(entry.Key);

                    }
                }
            }
        }

        #region IDictionary<Key,Value> Members

        public virtual void Add(Key key, Value value)
        {
            RemoveExpiredItems();
            // New entries get the current cache lifetime; a later SetCacheSeconds does not change
            // entries already stored.
            cache.Add(key, new CachedObject<Value>(value, m_cacheSeconds));
        }

        public bool ContainsKey(Key key)
        {
            RemoveExpiredItems();
            return cache.ContainsKey(key);
        }

        public ICollection<Key> Keys
        {
            get { throw new NotSupportedException(); }
        }

        public virtual bool Remove(Key key)
        {
            // Explicit removal does not call the remove callback, which runs only for expired
            // entries.
            return cache.Remove(key);
        }

        public Value GetOrAdd(Key key, Func<Key, Value> factory)
        {
            RemoveExpiredItems();

            // On a hit the stored value is returned and factory is not called; the expiry still
            // counts from when the entry was first stored.
            return cache.GetOrAdd(key, k => new CachedObject<Value>(factory(k), m_cacheSeconds)).LFObj;
        }

        public bool TryGetValue(Key key, out Value value)
        {
            RemoveExpiredItems();
            CachedObject<Value> temp;
            if (cache.TryGetValue(key, out temp))
            {
                value = temp.LFObj;
                return true;
            }
            value = default(Value);
            return false;
        }

        public ICollection<Value> Values
        {
            get { throw new NotSupportedException(); }
        }

        public virtual Value this[Key key]
        {
            get
            {
                RemoveExpiredItems();
                return cache[key].LFObj;
            }
            set
            {
                // Setting replaces the entry with a fresh one, which restarts its lifetime.
                cache[key] = new CachedObject<Value>(value, m_cacheSeconds);
            }
        }

        #endregion

        #region ICollection<KeyValuePair<Key,Value>> Members

        public void Add(KeyValuePair<Key, Value> item)
        {
            throw new NotSupportedException();
        }

        public virtual void Clear()
        {
            // Clearing drops entries without calling the remove callback.
            cache.Clear();
        }

        public bool Contains(KeyValuePair<Key, Value> item)
        {
            RemoveExpiredItems();
            CachedObject<Value> temp;
            // A key match alone is not enough; the stored value must also equal item.Value under
            // the default equality comparer.
            return cache.TryGetValue(item.Key, out temp) && EqualityComparer<Value>.Default.Equals(temp.LFObj, item.Value);
        }

        public void CopyTo(KeyValuePair<Key, Value>[] array, int arrayIndex)
        {
            throw new NotSupportedException();
        }

        public int Count
        {
            get
            {
                RemoveExpiredItems();
                // Purged first, so the count excludes entries that have expired but were still
                // stored.
                return cache.Count;
            }
        }

        public bool IsReadOnly
        {
            get
            {
                return false;
            }
        }

        public bool Remove(KeyValuePair<Key, Value> item)
        {
            throw new NotSupportedException();
        }

        public void SetCacheSeconds(int cacheSeconds)
        {
            m_cacheSeconds = Math.Max(10, cacheSeconds);
        }

        public int GetCacheSeconds()
        {
            return m_cacheSeconds;
        }
        #endregion

        #region IEnumerable<KeyValuePair<Key,Value>> Members

        public IEnumerator<KeyValuePair<Key, Value>> GetEnumerator()
        {
            RemoveExpiredItems();
            // Yields unwrapped key-value pairs for the entries that remained after the purge.
            return cache
                .Select(p => new KeyValuePair<Key, Value>(p.Key, p.Value.LFObj))
                .GetEnumerator();
        }

        #endregion

        #region IEnumerable Members

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            throw new NotSupportedException();
        }

        #endregion


    }
}
