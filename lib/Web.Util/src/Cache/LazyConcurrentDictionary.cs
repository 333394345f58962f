/*
 * Keeps each value inside a Lazy in a ConcurrentDictionary, so that GetOrAdd publishes one Lazy
 * per key first and only then runs the factory through it. Values given by Add or the indexer are
 * wrapped by Ready and need no factory. Every read that hands out a value (TryGetValue, the
 * indexer, Values, Contains, enumeration) forces the stored Lazy, so it may wait for a factory
 * still running in GetOrAdd or throw that factory's exception.
 */
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace Web.Util.Cache
{
    /// <summary>
    /// A thread-safe dictionary whose GetOrAdd runs the value factory at most once per key, even
    /// when several threads ask for the same missing key at the same time.
    /// </summary>
    public class LazyConcurrentDictionary<TKey, TValue> : IDictionary<TKey, TValue>
    {
        private readonly ConcurrentDictionary<TKey, Lazy<TValue>> m_dictionary = new ConcurrentDictionary<TKey, Lazy<TValue>>();

        /// <summary>
        /// Wraps a value that is already known: the closure only returns the captured value and
        /// does no work.
        /// </summary>
        private static Lazy<TValue> Ready(TValue value)
        {
            return new Lazy<TValue>(() => value, LazyThreadSafetyMode.None);
        }

        public TValue GetOrAdd(TKey key, Func<TKey, TValue> factory)
        {
            // ConcurrentDictionary.GetOrAdd may run this lambda on several racing threads, but
            // only one Lazy is stored and returned to all of them. The others are dropped without
            // being forced, and ExecutionAndPublication runs the stored one's factory once.
            Lazy<TValue> lazy = m_dictionary.GetOrAdd(key, k => new Lazy<TValue>(() => factory(k), LazyThreadSafetyMode.ExecutionAndPublication));
            // The removal below matches key and Lazy together, so a Lazy stored in the meantime by
            // another GetOrAdd or by the indexer stays.
            try
            {
                // Threads that reach here while the factory runs wait for it. An exception is kept
                // by the Lazy, so each of those threads gets the same exception.
                return lazy.Value;
            }
            catch
            {
                // A factory that failed is not kept, so the next call tries again.
                ((ICollection<KeyValuePair<TKey, Lazy<TValue>>>)m_dictionary).Remove(new KeyValuePair<TKey, Lazy<TValue>>(key, lazy));
                throw;
            }
        }

        /// <summary>
        /// Adds the key; throws ArgumentException when it is there already.
        /// </summary>
        public void Add(TKey key, TValue value)
        {
            // This also fails when a GetOrAdd for the key is still computing, because its Lazy is
            // already stored.
            if (!m_dictionary.TryAdd(key, Ready(value)))
            {
                throw new ArgumentException("An item with the same key has already been added.");
            }
        }

        public bool ContainsKey(TKey key)
        {
            return m_dictionary.ContainsKey(key);
        }

        public bool Remove(TKey key)
        {
            Lazy<TValue> removed;
            // Removing a key whose factory is running does not stop that factory. Callers already
            // holding its Lazy still get its value, and a later GetOrAdd starts a new one.
            return m_dictionary.TryRemove(key, out removed);
        }

        public bool TryGetValue(TKey key, out TValue value)
        {
            Lazy<TValue> lazy;
            if (m_dictionary.TryGetValue(key, out lazy))
            {
                value = lazy.Value;
                return true;
            }
            value = default(TValue);
            return false;
        }

        public TValue this[TKey key]
        {
            get { return m_dictionary[key].Value; }
            // This replaces any pending Lazy. GetOrAdd callers already holding the old Lazy still
            // get the factory's result, not this value.
            set { m_dictionary[key] = Ready(value); }
        }

        public ICollection<TKey> Keys
        {
            // Keys and Count include keys whose factory has not finished yet.
            get { return m_dictionary.Keys; }
        }

        public ICollection<TValue> Values
        {
            // Forces every Lazy and copies the values into a new list, so later changes to the
            // dictionary do not show in it.
            get { return m_dictionary.Values.Select(lazy => lazy.Value).ToList(); }
        }

        public int Count
        {
            get { return m_dictionary.Count; }
        }

        public bool IsReadOnly
        {
            get { return false; }
        }

        public void Clear()
        {
            m_dictionary.Clear();
        }

        public void Add(KeyValuePair<TKey, TValue> item)
        {
            Add(item.Key, item.Value);
        }

        public bool Contains(KeyValuePair<TKey, TValue> item)
        {
            TValue value;
            return TryGetValue(item.Key, out value) && EqualityComparer<TValue>.Default.Equals(value, item.Value);
        }

        public void CopyTo(KeyValuePair<TKey, TValue>[] array, int arrayIndex)
        {
            foreach (KeyValuePair<TKey, TValue> item in this)
            {
                array[arrayIndex++] = item;
            }
        }

        public bool Remove(KeyValuePair<TKey, TValue> item)
        {
            Lazy<TValue> lazy;
            // The value is compared first; the pair removal then succeeds only if that same Lazy
            // is still stored, so a value replaced in between is kept.
            if (m_dictionary.TryGetValue(item.Key, out lazy) && EqualityComparer<TValue>.Default.Equals(lazy.Value, item.Value))
            {
                return ((ICollection<KeyValuePair<TKey, Lazy<TValue>>>)m_dictionary).Remove(new KeyValuePair<TKey, Lazy<TValue>>(item.Key, lazy));
            }
            return false;
        }

        public IEnumerator<KeyValuePair<TKey, TValue>> GetEnumerator()
        {
            foreach (KeyValuePair<TKey, Lazy<TValue>> item in m_dictionary)
            {
                // Each value is forced as it is reached. ConcurrentDictionary's enumerator does
                // not take a snapshot, so changes made during the loop may or may not appear.
                yield return new KeyValuePair<TKey, TValue>(item.Key, item.Value.Value);
            }
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
