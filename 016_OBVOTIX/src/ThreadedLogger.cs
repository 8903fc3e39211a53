/*
 * Runs writes on one background thread per instance so callers of Log do not wait on the write.
 * Log queues a closure and sets hasNewItems; ProcessQueue copies and clears the queue under its
 * lock, then runs that batch outside the lock in arrival order. waiting is set only while the
 * worker sits between batches, which is what Flush blocks on. Subclasses supply the actual write
 * in AsyncLogMessage.
 */
using System;
using System.Collections.Generic;
using System.Threading;

namespace OBVOTIX
{
    public abstract class ThreadedLogger : IDisposable
    {
        private Thread loggingThread;
        protected abstract void AsyncLogMessage(string message);
        private Queue<Action> queue = new Queue<Action>();
        private ManualResetEvent hasNewItems = new ManualResetEvent(false);
        private ManualResetEvent terminate = new ManualResetEvent(false);
        private ManualResetEvent waiting = new ManualResetEvent(false);
        public ThreadedLogger()
        {
            // A background thread does not keep the process alive, so messages still queued at
            // exit without Dispose are lost.
            loggingThread = new Thread(new ThreadStart(ProcessQueue)) { IsBackground = true };
            loggingThread.Start();
        }
        private void ProcessQueue()
        {
            while (true)
            {
                waiting.Set();
                // When both events are set WaitAny returns the lowest index, so a pending batch is
                // handled before terminate ends the loop.
                int handle = WaitHandle.WaitAny(new WaitHandle[] { hasNewItems, terminate });
                if (handle == 1) return;
                hasNewItems.Reset();
                waiting.Reset();
                Queue<Action> pending;
                lock (queue)
                {
                    pending = new Queue<Action>(queue);
                    queue.Clear();
                }
                foreach (var action in pending)
                {
                    action();
                }
            }
        }
        public void Log(string message)
        {
            lock (queue)
            {
                queue.Enqueue(() => AsyncLogMessage(message));
            }
            hasNewItems.Set();
        }
        public void Flush()
        {
            waiting.WaitOne();
        }
        public void Dispose()
        {
            terminate.Set();
            loggingThread.Join();
        }
    }
}
