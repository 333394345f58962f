using System;
using System.Threading;

namespace Web.Util
{
    /// <summary>
    /// Holds the monitor of an object from construction until Dispose, for use in a using block.
    /// </summary>
    public sealed class LockWrapper : IDisposable
    {
        private object m_lockObject;

        public LockWrapper(object lockObject)
        {
            if (lockObject == null)
            {
                throw new ArgumentNullException("lockObject");
            }
            Monitor.Enter(lockObject);
            m_lockObject = lockObject;
        }

        /// <summary>
        /// Releases the monitor; a second call does nothing.
        /// </summary>
        public void Dispose()
        {
            object lockObject = Interlocked.Exchange(ref m_lockObject, null);
            if (lockObject != null)
            {
                Monitor.Exit(lockObject);
            }
        }
    }
}
