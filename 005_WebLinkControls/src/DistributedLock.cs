/*
 * Provides named locks held for one session, either in process or through a shared distributed
 * set. DistributedLockWrapper picks the kind from the requested mode and the storage mode, and
 * disposing it releases the lock, so it suits a using block. The distributed lock claims a key by
 * adding it to the shared "DistributedLocks" set and retries with growing sleeps until the add
 * succeeds. A per-process map of key to thread id lets the same thread enter a key it already
 * holds. In-process locks share one lock object per session-and-key pair, and those objects stay
 * until ClearSessionLockObjects removes them.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Web.Configuration;
using Web.Util;
using Obnevio.WebAccess.WebStorage;
using WLConfigUtility;

namespace WebLinkControls
{
    internal abstract class LockBase
    {
        /// <summary>
        /// Set only when this instance itself acquired the lock; ReleaseLock does nothing while it
        /// is false.
        /// </summary>
        protected bool m_ownsLock = false;
        public abstract void ReleaseLock();

        protected string m_sessionId = "";
        protected string m_lockKey = "";
        protected LockBase() {}
    }

    internal class DistributedLock : LockBase
    {
        /// <summary>
        /// Maps a lock key to the managed thread id that holds it in this process, and is shared by
        /// all sessions, because the key alone is used.
        /// </summary>
        static ConcurrentDictionary<string, int> s_threadLockOwners = new ConcurrentDictionary<string, int>();

        public DistributedLock(string sessionId, string lockKey)
        {
            m_sessionId = sessionId;
            m_lockKey = lockKey;

            // Check if the current thread already owns the lock
            int lockOwnerId;
            bool boolReentrantCheck = s_threadLockOwners.TryGetValue(m_lockKey, out lockOwnerId);
            // A re-entrant acquire returns without setting m_ownsLock, so releasing that inner
            // instance leaves the outer holder's lock in place.
            if (boolReentrantCheck && lockOwnerId == System.Threading.Thread.CurrentThread.ManagedThreadId)
            {
                return;
            }

            IStateServer state = WebStorageUtil.GetWebStorage(sessionId);

            try
            {
                int attempt = 0;
                ISet<string> distributedLockSet = state.GetSet("DistributedLocks", WebStorageTech.Distributed, WebStorageType.Shared);
                while (true)
                {
                    bool returnSuccess = false;
                    try
                    {
                        // Only the caller whose Add succeeds owns the key; a failed Add, or a
                        // DynamoDB conditional-check failure caught below, counts as a lost race.
                        if (distributedLockSet.Add(m_lockKey))
                        {
                            s_threadLockOwners[m_lockKey] = System.Threading.Thread.CurrentThread.ManagedThreadId;
                            m_ownsLock = true;
                            returnSuccess = true;
                        }
                    }
                    catch (Amazon.DynamoDBv2.Model.ConditionalCheckFailedException)
                    {
                        //There is no return here because these exceptions are expected when a write fails.
                        //Do nothing because we are expecting a collision if we lost
                        //We need to register this "exception" as a failure which is handled below
                    }

                    if (returnSuccess) return;

                    // Backoff: the first 10 failed attempts sleep 50 ms each (500 ms), attempts 10
                    // to 99 sleep 100 ms (9 s more), and every later attempt sleeps 200 ms; the
                    // loop has no attempt limit.
                    int times = 0;
                    if (attempt < 10)
                    {
                        times = 50;
                    }
                    else if (attempt < 100)
                    {
                        times = 100;
                    }
                    else
                    {
                        times = 200;
                    }
                    //Sleep until lock becomes available
                    Thread.Sleep(times);
                    attempt++;
                }
            }
            catch (Exception ex)
            {
                // Any other exception is logged at FATAL and rethrown, so the constructor fails
                // without owning the lock.
                Logger.WriteLogEntry(ex, WLLogLevel.FATAL);
                throw;
            }
        }

        public override void ReleaseLock()
        {
            if (!m_ownsLock)
            {
                return;
            }

            if (string.IsNullOrEmpty(m_lockKey))
            {
                throw new Exception("Invalid distributed lock state");
            }

            try
            {
                IStateServer state = WebStorageUtil.GetWebStorage(m_sessionId);

                ISet<string> distributedLockSet = state.GetSet("DistributedLocks", WebStorageTech.Distributed, WebStorageType.Shared);
                // A key that is missing from the shared set is an error here, not a silent
                // success.
                if (!distributedLockSet.Remove(m_lockKey))
                {
                    throw new Exception("Error removing distributed lock");
                }

                int lockThreadId;
                // The thread entry is cleared after the shared key is removed, and the key is
                // blanked so a second release returns early at the ownership check.
                s_threadLockOwners.TryRemove(m_lockKey, out lockThreadId);
                m_lockKey = "";
                m_ownsLock = false;
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.FATAL);
                throw;
            }
        }
    }

    internal class InProcLockInfo
    {
        public object m_lockObj;
        //This is where we store the session Id so that we can clean up in the future
        public string m_sessionId;
        public InProcLockInfo(string sessionId)
        {
            m_sessionId = sessionId;
            m_lockObj = new object();
        }
    }

    internal class InProcessLock : LockBase
    {
        /// <summary>
        /// Keyed by sessionId concatenated with lockKey, so equal lock keys in different sessions
        /// get different lock objects.
        /// </summary>
        private static ConcurrentDictionary<string, InProcLockInfo> s_inprocLocks = new ConcurrentDictionary<string, InProcLockInfo>();
        private Web.Util.LockWrapper m_inprocLock = null;

        public InProcessLock(string sessionId, string lockKey)
        {
            m_sessionId = sessionId;
            m_lockKey = lockKey;

            // GetOrAdd gives concurrent callers for the same session and key the same
            // InProcLockInfo, and so the same lock object.
            InProcLockInfo lockObj = s_inprocLocks.GetOrAdd(sessionId + m_lockKey, (unused) => { return new InProcLockInfo(sessionId); });
            m_inprocLock = new Web.Util.LockWrapper(lockObj.m_lockObj);
            m_ownsLock = true;
        }

        public override void ReleaseLock()
        {
            // Nulling the wrapper after Dispose makes a second release do nothing.
            if (m_inprocLock != null)
            {
                m_inprocLock.Dispose();
                m_inprocLock = null;
                m_ownsLock = false;
            }
        }

        //Clears all the lock objects associated with a particular session Id
        public static void ClearSessionLockObjects(string sessionId)
        {
            try
            {
                // Iterating a snapshot of the keys lets entries be removed during the loop; any
                // exception is logged at ERROR and not rethrown.
                foreach (string key in s_inprocLocks.Keys.ToArray())
                {
                    //Check to see if this entry in our concurrent dictionary is associated with our particular session
                    if (s_inprocLocks[key].m_sessionId == sessionId)
                    {
                        InProcLockInfo tempVal;
                        //If it is, then we remove it from our dictionary
                        s_inprocLocks.TryRemove(key, out tempVal);
                    }
                }
            }
            catch (Exception ex)
            {
                WLConfigUtility.Logger.WriteLogEntry(ex, WLConfigUtility.WLLogLevel.ERROR);
            }
        }
    }

    public class DistributedLockWrapper : IDisposable
    {
        public enum LockMode
        {
            InProc = 0,
            Distributed = 1,
        }
        private LockBase m_lock;

        public DistributedLockWrapper(string sessionId, string lockKey, LockMode mode = DistributedLockWrapper.LockMode.InProc)
        {
            // A distributed lock is used only when persistent storage mode is on and Distributed
            // is requested; every other combination takes an in-process lock.
            if (WebStorageUtil.PersistentStorageMode() && mode == LockMode.Distributed)
            {
                m_lock = new DistributedLock(sessionId, lockKey);
            }
            else
            {
                m_lock = new InProcessLock(sessionId, lockKey);
            }
        }

        public void ReleaseLock()
        {
            if (m_lock != null)
            {
                m_lock.ReleaseLock();
            }
        }

        public void Dispose()
        {
            ReleaseLock();
        }

        // Clear lock objects in a particular session that no longer exists.
        public static void ClearSessionLockObjects(string sessionId)
        {
            InProcessLock.ClearSessionLockObjects(sessionId);
        }
    }
}
