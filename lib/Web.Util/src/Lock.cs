/*
 * Each method enters the lock before it creates the Releaser, so if entering throws there is
 * nothing to release. Disposing the returned object runs the matching exit once.
 */
using System;
using System.Threading;

namespace Web.Util
{
    /// <summary>
    /// Read and write locks of a ReaderWriterLockSlim, held until the returned object is disposed.
    /// </summary>
    public static class Lock
    {
        public static IDisposable GetReaderLock(ReaderWriterLockSlim rwLock)
        {
            rwLock.EnterReadLock();
            return new Releaser(rwLock.ExitReadLock);
        }

        public static IDisposable GetWriterLock(ReaderWriterLockSlim rwLock)
        {
            rwLock.EnterWriteLock();
            return new Releaser(rwLock.ExitWriteLock);
        }

        private sealed class Releaser : IDisposable
        {
            private Action m_release;

            public Releaser(Action release)
            {
                m_release = release;
            }

            public void Dispose()
            {
                // Clearing the action atomically means a second Dispose, even from another thread,
                // does not exit the lock again.
                Action release = Interlocked.Exchange(ref m_release, null);
                if (release != null)
                {
                    release();
                }
            }
        }
    }
}
