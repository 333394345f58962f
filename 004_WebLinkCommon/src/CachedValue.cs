using System;
using System.Threading;

namespace WebLinkCommon
{
    /// <summary>
    /// Utility class for storing a value within a memory cache. 
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public class CachedValue<T> : IDisposable where T : class
    {
        /// <summary>
        /// Timer to use for expiring the value held by this cached value
        /// </summary>
        private readonly Timer m_timer;

        /// <summary>
        /// Cached value
        /// </summary>
        private T m_value;

        /// <summary>
        /// How long the value has left to live within cache until it is expired and removed
        /// </summary>
        private readonly int m_cacheLengthMs;

        /// <summary>
        /// Construct the cached value with a max length of time it can live in cache until it is expired
        /// </summary>
        /// <param name="cacheLengthMs"></param>
        public CachedValue(int cacheLengthMs)
        {
            m_cacheLengthMs = cacheLengthMs;
            m_timer = new Timer(Invalidate);
        }


        /// <summary>
        /// Returns the value if it exists, otherwise null. When set, caches the value
        /// </summary>
        public T Value
        {
            get => m_value;
            set
            {
                // Every set restarts the single-shot expiry, so the value lives m_cacheLengthMs
                // after the last assignment, not the first.
                m_timer.Change(m_cacheLengthMs, Timeout.Infinite);
                m_value = value;
            }
        }

        /// <summary>
        /// Internal method to invalidate this cached value
        /// </summary>
        /// <param name="unused"></param>
        private void Invalidate(object unused)
        {
            // Runs on a thread-pool timer thread; readers may see the old value or null depending
            // on timing.
            m_value = null;
        }

        /// <summary>
        /// Dispose of the timer for this cached item
        /// </summary>
        public void Dispose()
        {
            // Without disposing, the timer keeps this instance alive and may still clear the
            // value.
            m_timer.Dispose();
        }
    }
}
