/*
 * Runs queued actions on a resizable set of named background threads that all share one work
 * queue, one auto-reset wake event and one manual-reset shutdown event. QueueWork rejects new
 * items once the queue holds QueueLimit of them; the generic overload wraps a function so its
 * result or exception arrives through a Task. Each worker loops, dequeuing and running jobs or
 * waiting for a wake, shutdown or one-minute timeout. When requested, a worker creates a WPF
 * dispatcher for its own thread and shuts it down on exit.
 */
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Threading;
using System.Threading.Tasks;
using WLConfigUtility;
using System.Windows.Threading;

namespace WebLinkControls
{
    /// <summary>
    /// Thrown by QueueWork when the pending queue is already at QueueLimit.
    /// </summary>
    internal class QueueFullException : Exception { }

    class WLThreadPool
    {
        /// <summary>
        /// Holds the worker objects, not the threads; removing an entry does not stop a thread,
        /// only Retire does.
        /// </summary>
        List<ThreadPoolImpl> threads;

        int poolSize = 4;
        public int PoolSize
        {
            get { return poolSize; }
            set
            {
                // Growing the pool starts the missing workers, and shrinking it retires workers
                // from the end of the list. A retired worker exits only when it next checks
                // isAlive, which happens after its current job or after a wake, shutdown or
                // 60-second timeout.
                if (value <= 0)
                    throw new ArgumentException("PoolSize");

                poolSize = value;

                if (threads.Count < poolSize)
                    LaunchThreads();
                while (threads.Count > poolSize)
                {
                    var impl = threads[threads.Count-1];
                    impl.Retire();
                    threads.RemoveAt(threads.Count-1);
                }
            }
        }

        public int QueueLimit { get; set; } = 12;

        ConcurrentQueue<Action> workQueue = new ConcurrentQueue<Action>();
        /// <summary>
        /// Starts signaled, so the first worker to wait goes straight back to checking the queue.
        /// </summary>
        AutoResetEvent workEvent = new AutoResetEvent(true);
        /// <summary>
        /// Manual reset, so once it is set every waiting worker sees it, not just one.
        /// </summary>
        ManualResetEvent shutdownEvent = new ManualResetEvent(false);
        bool requiresDispatcher;

        string name = "";

        public WLThreadPool(string name, int poolSize, int queueLimit, bool requiresDispatcher)
        {
            Logger.WriteLogEntry($"Creating WLThreadPool ({name}, {poolSize}, {queueLimit})", WLLogLevel.DEBUG);
            
            threads = new List<ThreadPoolImpl>();
            this.requiresDispatcher = requiresDispatcher;
            this.name = name;
            // The PoolSize setter already starts the threads, so the LaunchThreads call below
            // finds the count at PoolSize and starts none.
            PoolSize = poolSize;
            QueueLimit = queueLimit;
            LaunchThreads();
        }

        private void LaunchThreads()
        {
            // Starting at threads.Count lets new thread names continue the numbering: growing from
            // 4 to 6 adds "-4" and "-5".
            for (int i=threads.Count; i<PoolSize; ++i)
            {
                var impl = new ThreadPoolImpl(workQueue, workEvent, shutdownEvent, requiresDispatcher);
                var thread = new Thread(impl.Run);
                thread.IsBackground = true;
                thread.Priority = ThreadPriority.BelowNormal;
                thread.Name = $"{name}-{i}";
                Logger.WriteLogEntry("Launching thread " + thread.Name, WLLogLevel.DEBUG);

                thread.Start();
                threads.Add(impl);
            }
        }

        /// <summary>
        /// Workers waiting in WaitAny stop on the shutdown signal, and a worker that is mid-job
        /// stops after that job. Items still in the queue are not run.
        /// </summary>
        public void Shutdown()
        {
            foreach (var worker in threads)
            {
                worker.Retire();
            }
            shutdownEvent.Set();
            threads.Clear();
        }

        public void QueueWork(Action a)
        {
            // Only items still waiting count toward the limit, since running jobs are already
            // dequeued: with a limit of 12, the thirteenth waiting item is refused.
            if (workQueue.Count >= QueueLimit)
                throw new QueueFullException();
            workQueue.Enqueue(a);
            // One Set wakes at most one waiter; Sets that arrive close together can merge, but
            // workers loop back to the queue after each job and wake on the 60-second timeout.
            WakeWorker();
            Logger.WriteLogEntry($"WLThreadPool ({name}) queued work item", WLLogLevel.DEBUG);
        }

        public Task<T> QueueWork<T>(Func<T> f)
        {
            TaskCompletionSource<T> taskSource = new TaskCompletionSource<T>();
            // Exceptions from f are stored in the task rather than reaching the worker's logging,
            // while QueueFullException is still thrown synchronously to the caller.
            QueueWork(() =>
            {
                try
                {
                    var retVal = f();
                    taskSource.SetResult(retVal);
                }
                catch (Exception ex)
                {
                    taskSource.SetException(ex);
                }
            });
            return taskSource.Task;
        }
        private void WakeWorker()
        {
            workEvent.Set();
        }
    }

    class ThreadPoolImpl
    {
        ConcurrentQueue<Action> workQueue = new ConcurrentQueue<Action>();
        EventWaitHandle workEvent;
        EventWaitHandle shutdownEvent;

        bool requiresDispatcher;

        public ThreadPoolImpl(ConcurrentQueue<Action> workQueue, AutoResetEvent workEvent, EventWaitHandle shutdownEvent, bool requiresDispatcher)
        {
            // The constructor replaces the field's own new queue with the pool's shared one, so
            // every worker reads from the same queue.
            this.workQueue = workQueue;
            this.workEvent = workEvent;
            this.shutdownEvent = shutdownEvent;
            this.requiresDispatcher = requiresDispatcher;
        }

        bool isAlive = true;
        public void Retire()
        {
            isAlive = false;
        }

        private static void LogDebugMessage(string msg, params object[] args)
        {
            if (args != null && args.Length > 0)
                msg = string.Format(msg, args);
            msg = $"WLThreadPool ({Thread.CurrentThread.Name}): {msg}";
            Logger.WriteLogEntry(msg, WLLogLevel.DEBUG);
        }

        public void Run()
        {
            Dispatcher dispatcher = null;
            if (requiresDispatcher)
            {
                // CurrentDispatcher returns, or creates, the dispatcher for this worker thread,
                // which is why the lookup happens inside Run.
                dispatcher = System.Windows.Threading.Dispatcher.CurrentDispatcher;
                
                if (dispatcher == null)
                    Logger.WriteLogEntry("Unable to get dispatcher for Worker thread", WLLogLevel.ERROR);
            }

            // WaitAny reports the lowest signaled index, so listing shutdownEvent first makes
            // shutdown win when both events are set.
            var waitHandles = new[] { shutdownEvent, workEvent };
            while (isAlive)
            {
                try
                {
                    if (workQueue.TryDequeue(out Action job))
                    {
                        try
                        {
                            LogDebugMessage("Worker pulled job from queue");
                            job();
                        }
                        finally
                        {
                            LogDebugMessage("Worker completed job");
                        }
                    }
                    else
                    {
                        // The 60-second timeout brings the loop back to check isAlive and the
                        // queue even if no event fires.
                        int index = WaitHandle.WaitAny(waitHandles, 60000);
                        if (index == 0) // shutdownEvent
                            break;
                        // if workEvent is signaled, or timeout, loop again.
                    }
                }
                catch (Exception ex)
                {
                    // A failing job is logged and the worker keeps running, so one bad item never
                    // ends the thread.
                    Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
                }
            }

            LogDebugMessage("Worker thread exiting");
            if (dispatcher != null)
            {
                // Ends the dispatcher that this worker thread created.
                dispatcher.InvokeShutdown();
            }
        }
    }
}
