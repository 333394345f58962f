using System;
using System.Collections.Generic;
using System.Threading;

namespace Web.Util.Cache
{
    /// <summary>
    /// Results of a computation kept in a dictionary the caller owns. QueryCache returns the kept
    /// result or computes it; threads asking for the same key while it is being computed wait
    /// for that one computation instead of starting their own.
    /// </summary>
    public class ComputationCache<TKey, TValue>
    {
        private readonly IDictionary<TKey, TValue> m_results;
        private readonly Dictionary<TKey, Lazy<TValue>> m_pending = new Dictionary<TKey, Lazy<TValue>>();

        public ComputationCache(IDictionary<TKey, TValue> results)
        {
            m_results = results;
        }

        public TValue QueryCache(TKey key, Func<TKey, TValue> compute)
        {
            Lazy<TValue> computation;
            lock (m_pending)
            {
                TValue value;
                if (m_results.TryGetValue(key, out value))
                {
                    return value;
                }
                if (!m_pending.TryGetValue(key, out computation))
                {
                    computation = new Lazy<TValue>(() => compute(key), LazyThreadSafetyMode.ExecutionAndPublication);
                    m_pending[key] = computation;
                }
            }

            try
            {
                TValue result = computation.Value;
                lock (m_pending)
                {
                    // A Remove made while computing also dropped the pending entry: the result is
                    // then handed back but not kept.
                    Lazy<TValue> current;
                    if (m_pending.TryGetValue(key, out current) && current == computation)
                    {
                        m_results[key] = result;
                        m_pending.Remove(key);
                    }
                }
                return result;
            }
            catch
            {
                lock (m_pending)
                {
                    Lazy<TValue> current;
                    if (m_pending.TryGetValue(key, out current) && current == computation)
                    {
                        m_pending.Remove(key);
                    }
                }
                throw;
            }
        }

        public bool Remove(TKey key)
        {
            lock (m_pending)
            {
                m_pending.Remove(key);
                return m_results.Remove(key);
            }
        }
    }
}
