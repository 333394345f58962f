/*
 * An expiring cache for disposable values: the base constructor gets a callback that disposes a
 * value and swallows any exception. A one-shot timer is armed when an entry is added or set, and
 * when it fires it re-arms itself while entries remain. Replacing a key's value disposes the old
 * value unless it equals the new one, and Clear disposes every value before emptying the cache.
 * Timer state in m_timerRunning is switched with Interlocked.Exchange, so only the caller that
 * actually flips the flag changes the timer.
 */
namespace WebLinkCommon {
 
   public class DisposableExpiringCache<Key, Value> : ExpiringCache<Key, Value>, System.IDisposable where Value : System.IDisposable
 { 
        private System.Threading.Timer m_timer = null;
        /// <summary>
        /// 1 while the timer is taken to be armed, 0 otherwise.
        /// </summary>
        private int m_timerRunning = 0;
       
        public DisposableExpiringCache(int cacheSeconds) : base (cacheSeconds, (v) => 
        { 
          try 
          { 
             v.Dispose(); 
          } 
          catch {} }) 
          { m_timer = new System.Threading.Timer((o) => 
            { 
              try
               {
                // Stopping first sets the flag back to 0, so the StartTimer exchange from 0 to 1
                // succeeds and the timer is armed again.
                StopTimer();
                if (this.Count > 0) 
                    StartTimer();
               } catch {  } }, null, -1, -1);
          }
        public override void Add(Key key, Value value) { this.StartTimer(); base.Add(key, value); }

        public override bool Remove(Key key) { return base.Remove(key); }

        public override void Clear()
        {
            foreach (var kvp in this)
            {
                 try { kvp.Value.Dispose(); } catch {}
            }
            base.Clear();
            StopTimer();
        }
         
        public override Value this[Key key]
        {
            get
            {
                return base[key];
            }
            set
            {
                try
                {
                    // If reading base[key] throws, the catch lets the assignment go ahead.
                    var oldValue = base[key];
                    // The equality check keeps a value from being disposed when it is assigned
                    // again to its own key.
                    if (oldValue != null && !System.Collections.Generic.EqualityComparer<Value>.Default.Equals(oldValue, value))
                        oldValue.Dispose();
                }
                catch { }

                base[key] = value;
                StartTimer();
            }
        }

        private void StartTimer()
        {
            ResetTimer(true);
        }

        private void StopTimer()
        {
            ResetTimer(false);
        }

        private void ResetTimer(bool run)
        {
            int expectedValue, newValue, dueTime;
            if (run)
            {
                expectedValue = 0;
                newValue = 1;
                // For example, 30 cache seconds gives a due time of 30000 ms, and the period of -1
                // makes the timer fire once.
                dueTime = GetCacheSeconds() * 1000;
            }
            else
            {
                expectedValue = 1;
                newValue = 0;
                dueTime = -1;
            }
            // Exchange returns the previous flag value, so the timer is changed only when the flag
            // actually moves from expectedValue to newValue. If Change fails or throws, the flag
            // is restored.
            if (System.Threading.Interlocked.Exchange(ref m_timerRunning, newValue) == expectedValue)
            {
                try
                {
                    if (!m_timer.Change(dueTime, -1))
                        System.Threading.Interlocked.Exchange(ref m_timerRunning, expectedValue);
                }
                catch
                {
                    System.Threading.Interlocked.Exchange(ref m_timerRunning, expectedValue);
                }
            }
        }

        public void Dispose(/*implements IDisposable*/)
        {
            Dispose(true); System.GC.SuppressFinalize(this);
        }
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Clear disposes the values and stops the timer before the timer itself is
                // disposed.
                Clear();
                if (m_timer != null)
                {
                    m_timer.Dispose(); m_timer = null;
                }
            }
        }  
    }
}
