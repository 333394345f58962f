using System;
using WLConfigUtility;
using Obnevio.DocumentServices;
using System.Web;
using Obnevio.RepositoryAccess;
using System.Threading;
using Util;

namespace WebLinkControls
{
    /// <summary>
    /// MyAsyncResult is used by the Asynchronous Pages to Auto GetDoc, 
    /// Manage threading and handle extraData that is passed around.
    /// </summary>
    internal class MyAsyncResult : IAsyncResult
    {
        // Stores the current httpContext to be passed around by outside asych calls.
        public readonly HttpContext Context;

        // Stores the Internationilizer strings object to be used for setting error messages in outside classes.
        public readonly Internationalizer StringTable = new Internationalizer();

        // Stores different information within different outside threads.
        private bool m_complete;
        /// <summary>
        /// Set from the asynch argument of Completed. CompletedSynchronously returns this value as
        /// it is.
        /// </summary>
        private bool m_completeAsynch;
        private ManualResetEvent m_handle;
        private AsyncCallback m_cb;
        private object m_extraData;

        // Stores an object to lock for thread safety. 
        private readonly object syncRoot_ = new object();

        /// <summary>
        /// The constructor for MyAsyncResult to keep the internationalizer, context and extradata
        /// </summary>
        /// <param name="context"></param>
        /// <param name="cb"></param>
        /// <param name="extraData"></param>
        public MyAsyncResult(HttpContext context, AsyncCallback cb, object extraData)
        {
            this.Context = context;
            this.StringTable.LoadStrings();
            m_cb = cb;
            m_extraData = extraData;
        }

        /// <summary>
        /// The extra data inputed into the setter
        /// </summary>
        public object AsyncState
        {
            get { return m_extraData; }
        }

        /// <summary>
        /// Returns a WaitHandle to wait on for the setted information to be completed.
        /// </summary>
        public WaitHandle AsyncWaitHandle
        {
            get
            {
                lock (syncRoot_)
                {
                    // The handle is created lazily and starts signalled if completion has already
                    // happened. A waiter that arrives after Completed therefore never blocks.
                    if (m_handle == null) m_handle = new ManualResetEvent(m_complete);
                    return m_handle;
                }
            }
        }

        /// <summary>
        /// Marks the operation as completed, signals the wait handle and queues the callback.
        /// </summary>
        /// <param name="asynch"></param>
        internal void Completed(bool asynch)
        {
            // The lock makes setting the flags and the handle atomic with respect to
            // AsyncWaitHandle. That way a handle created concurrently is either signalled here or
            // created already set.
            lock (syncRoot_)
            {
                m_complete = true;
                m_completeAsynch = asynch;
                if (m_handle != null)
                    m_handle.Set();

                // The callback runs on a pool thread, not under the lock and not on the completing
                // thread. It may run after Completed returns.
                ThreadPool.QueueUserWorkItem(InvokeCallback);
            }
        }

        /// <summary>
        /// A null callback is allowed. In that case completion is observed only through IsCompleted
        /// or the wait handle.
        /// </summary>
        private void InvokeCallback(object state)
        {
            if (m_cb != null)
                m_cb(this);
        }

        /// <summary>
        /// Returns if the current thread has completed asynschronously.
        /// </summary>
        public bool CompletedSynchronously
        {
            get
            {
                lock (syncRoot_)
                {
                    return m_completeAsynch;
                }
            }
        }

        /// <summary>
        /// Returns if the current thread has completed.
        /// </summary>
        public bool IsCompleted
        {
            get
            {
                lock (syncRoot_)
                {
                    return m_complete;
                }
            }
        }
    }
}
