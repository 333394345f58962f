/*
 * Runs a function once and hands its outcome to waiting readers and to event handlers. Begin runs
 * it on the caller's thread and BeginAsynch runs it on the thread pool. Either way the result or
 * exception is stored, handlers are queued to the thread pool, and the wait handle is set so
 * Result can unblock. Because handlers are queued, they may run before or after Result returns.
 */
using System;
using System.Threading;

namespace WebLinkCommon
{
    class Future<T>
    {
        private Func<T> m_func;
        private Exception _exception;
        private T _result;
        private EventWaitHandle _completeEvent = new ManualResetEvent(false);

        public event Action<T> OnComplete;
        public event Action<Exception> OnError;

        public Future(Func<T> func)
        {
            IsComplete = false;
            m_func = func;
        }

        public void Begin()
        {
            try
            {
                T result = m_func();
                _result = result;
                NotifySuccess(_result);
            }
            catch (Exception e)
            {
                _exception = e;

                NotifyError(e);
                // Rethrown to a direct caller of Begin after being stored, so Result rethrows it
                // later as well.
                throw;
            }
            finally
            {
                // Set in finally so waiting readers wake on failure as well as on success.
                IsComplete = true;
                _completeEvent.Set();
            }
        }

        public void BeginAsynch()
        {
            ThreadPool.QueueUserWorkItem((unused) => {
                try
                {
                    // The rethrow from Begin is swallowed here; the failure stays visible through
                    // Result and OnError.
                    Begin();
                }
                catch (Exception)
                {
                }
            });
        }

        private void NotifySuccess(T result)
        {
            ThreadPool.QueueUserWorkItem((unused) => {
                // The handler is copied to a local before the null check, so a concurrent
                // unsubscribe cannot clear it in between; exceptions from the handler are ignored.
                Action<T> current = OnComplete;
                if (current == null)
                {
                    return;
                }
                try
                {
                    current(result);
                }
                catch(Exception)
                {
                }
            });
        }

        private void NotifyError(Exception e)
        {
            ThreadPool.QueueUserWorkItem((unused) => {
                Action<Exception> current = OnError;
                if (current == null)
                {
                    return;
                }
                try
                { 
                    current(e);
                }
                catch(Exception)
                {
                }
            });
        }

        public bool IsComplete { get; private set; }

        public T Result
        {
            get
            {
                // Blocks until Begin finishes, so reading Result before Begin or BeginAsynch is
                // called waits indefinitely.
                _completeEvent.WaitOne();
                if (_exception != null)
                {
                    throw _exception;
                }
                else
                {
                    return _result;
                }
            }
        }
    }
}
