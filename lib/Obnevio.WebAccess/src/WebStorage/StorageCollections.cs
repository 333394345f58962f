/*
 * Wraps a plain HashSet or Dictionary kept as a StateServer value; reads go through Query and
 * writes through Change, both holding a lock on the inner collection. Change runs the callback
 * given by Attach after the lock is released, and the storage uses that callback to persist the
 * key. The callback is not serialized, so a copy read back from a file reports nothing until the
 * storage attaches a new one.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;

namespace Obnevio.WebAccess.WebStorage
{
    /// <summary>
    /// A thread-safe set kept in web storage. Enumeration walks a copy, so the set may be changed
    /// while it is enumerated. Each change is reported to the storage, which persists it in
    /// persistent mode.
    /// </summary>
    [Serializable]
    internal sealed class StorageSet<T> : ISet<T>
    {
        /// <summary>
        /// The only serialized state; it is also the lock object.
        /// </summary>
        private readonly HashSet<T> m_items = new HashSet<T>();

        /// <summary>
        /// Dropped by serialization; set again by Attach.
        /// </summary>
        [NonSerialized]
        private Action m_changed;

        /// <summary>
        /// Replaces any earlier callback.
        /// </summary>
        internal void Attach(Action changed)
        {
            m_changed = changed;
        }

        private TResult Change<TResult>(Func<HashSet<T>, TResult> change)
        {
            TResult result;
            lock (m_items)
            {
                result = change(m_items);
            }
            // Runs after every changing call, even one that changed nothing: Add of an existing
            // item returns false yet still reports a change.
            m_changed?.Invoke();
            return result;
        }

        private TResult Query<TResult>(Func<HashSet<T>, TResult> query)
        {
            lock (m_items)
            {
                return query(m_items);
            }
        }

        public int Count { get { return Query(s => s.Count); } }
        public bool IsReadOnly { get { return false; } }

        public bool Add(T item) { return Change(s => s.Add(item)); }
        void ICollection<T>.Add(T item) { Add(item); }
        public bool Remove(T item) { return Change(s => s.Remove(item)); }
        public void Clear() { Change(s => { s.Clear(); return true; }); }
        public bool Contains(T item) { return Query(s => s.Contains(item)); }
        /// <summary>
        /// Copies under the lock; a too small array throws as HashSet.CopyTo does.
        /// </summary>
        public void CopyTo(T[] array, int arrayIndex) { Query(s => { s.CopyTo(array, arrayIndex); return true; }); }

        /// <summary>
        /// The other sequence is enumerated while the lock is held.
        /// </summary>
        public void UnionWith(IEnumerable<T> other) { Change(s => { s.UnionWith(other); return true; }); }
        public void IntersectWith(IEnumerable<T> other) { Change(s => { s.IntersectWith(other); return true; }); }
        public void ExceptWith(IEnumerable<T> other) { Change(s => { s.ExceptWith(other); return true; }); }
        public void SymmetricExceptWith(IEnumerable<T> other) { Change(s => { s.SymmetricExceptWith(other); return true; }); }
        public bool IsSubsetOf(IEnumerable<T> other) { return Query(s => s.IsSubsetOf(other)); }
        public bool IsSupersetOf(IEnumerable<T> other) { return Query(s => s.IsSupersetOf(other)); }
        public bool IsProperSupersetOf(IEnumerable<T> other) { return Query(s => s.IsProperSupersetOf(other)); }
        public bool IsProperSubsetOf(IEnumerable<T> other) { return Query(s => s.IsProperSubsetOf(other)); }
        public bool Overlaps(IEnumerable<T> other) { return Query(s => s.Overlaps(other)); }
        public bool SetEquals(IEnumerable<T> other) { return Query(s => s.SetEquals(other)); }

        /// <summary>
        /// ToList takes a copy under the lock, so a foreach neither throws on concurrent changes
        /// nor sees them.
        /// </summary>
        public IEnumerator<T> GetEnumerator() { return Query(s => s.ToList()).GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    /// <summary>
    /// A thread-safe string-keyed dictionary kept in web storage; Keys, Values and enumeration are
    /// copies. Each change is reported to the storage, as with StorageSet.
    /// </summary>
    [Serializable]
    internal sealed class StorageDictionary<T> : IDictionary<string, T>
    {
        /// <summary>
        /// The only serialized state; it is also the lock object.
        /// </summary>
        private readonly Dictionary<string, T> m_items = new Dictionary<string, T>();

        [NonSerialized]
        private Action m_changed;

        internal void Attach(Action changed)
        {
            m_changed = changed;
        }

        private TResult Change<TResult>(Func<Dictionary<string, T>, TResult> change)
        {
            TResult result;
            lock (m_items)
            {
                result = change(m_items);
            }
            m_changed?.Invoke();
            return result;
        }

        private TResult Query<TResult>(Func<Dictionary<string, T>, TResult> query)
        {
            lock (m_items)
            {
                return query(m_items);
            }
        }

        public T this[string key]
        {
            // Getting a missing key throws KeyNotFoundException as Dictionary does; setting adds
            // or replaces.
            get { return Query(d => d[key]); }
            set { Change(d => { d[key] = value; return true; }); }
        }

        /// <summary>
        /// A copy: later changes are not seen, and changing the list does not change the
        /// dictionary.
        /// </summary>
        public ICollection<string> Keys { get { return Query(d => d.Keys.ToList()); } }
        public ICollection<T> Values { get { return Query(d => d.Values.ToList()); } }
        public int Count { get { return Query(d => d.Count); } }
        public bool IsReadOnly { get { return false; } }

        /// <summary>
        /// A duplicate key throws inside Change, before the callback, so nothing is persisted.
        /// </summary>
        public void Add(string key, T value) { Change(d => { d.Add(key, value); return true; }); }
        public void Add(KeyValuePair<string, T> item) { Add(item.Key, item.Value); }
        public bool Remove(string key) { return Change(d => d.Remove(key)); }
        /// <summary>
        /// Removes only when both key and value match, through Dictionary's explicit ICollection
        /// method.
        /// </summary>
        public bool Remove(KeyValuePair<string, T> item) { return Change(d => ((ICollection<KeyValuePair<string, T>>)d).Remove(item)); }
        public void Clear() { Change(d => { d.Clear(); return true; }); }
        public bool ContainsKey(string key) { return Query(d => d.ContainsKey(key)); }
        public bool Contains(KeyValuePair<string, T> item) { return Query(d => ((ICollection<KeyValuePair<string, T>>)d).Contains(item)); }

        /// <summary>
        /// Locks directly because an out parameter cannot be captured by the Query lambda.
        /// </summary>
        public bool TryGetValue(string key, out T value)
        {
            lock (m_items)
            {
                return m_items.TryGetValue(key, out value);
            }
        }

        public void CopyTo(KeyValuePair<string, T>[] array, int arrayIndex)
        {
            Query(d => { ((ICollection<KeyValuePair<string, T>>)d).CopyTo(array, arrayIndex); return true; });
        }

        /// <summary>
        /// Enumerates a copy taken under the lock, as StorageSet does.
        /// </summary>
        public IEnumerator<KeyValuePair<string, T>> GetEnumerator() { return Query(d => d.ToList()).GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }
}
