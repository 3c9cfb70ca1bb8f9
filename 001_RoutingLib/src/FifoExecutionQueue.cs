using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace RoutingLib
{
    public class FifoExecutionQueue
    {
        readonly Queue<WorkItem> _workItems = new Queue<WorkItem>();
        private bool _delegateQueuedOrRunning;
 	    private readonly bool _scheduleWork;

        public delegate void FifoExceptionEvent(WorkItem wi, Exception e);
        public event FifoExceptionEvent FifoExceptionCallback;
        public bool DelegateQueuedOrRunning
        {
            get { return _delegateQueuedOrRunning; }
        }

        public bool Flush(double dblMaxWaitSeconds)
        {
            DateTime dteEnd = DateTime.UtcNow.AddSeconds(dblMaxWaitSeconds);
            while (DateTime.UtcNow < dteEnd && (NumQueued > 0 || _delegateQueuedOrRunning))
            {
                Thread.Sleep(100);
            }
            return NumQueued == 0 && !_delegateQueuedOrRunning;
        }

        public int NumQueued { get { return _workItems.Count; } }

        /// <summary>
        /// Construct the FifoExecutionQueue, specifying whether work item processing is rescheduled.
        /// If scheduling is off, queued work items are executed one after another in a loop on one pool thread.
        /// If scheduling is on, processing is scheduled again with the Thread Pool after each work item, which
        /// has some overhead but does not hold on to a single pool thread.
        /// </summary>
        /// <param name="schedule">true to schedule each work item execution, false to execute them in a loop</param>
        public FifoExecutionQueue(bool schedule)
        {
            _scheduleWork = schedule;
        }

        /// <summary>
        /// Construct the FifoExecutionQueue with scheduling off: queued work items are executed one after another
        /// in a loop on one pool thread.
        /// </summary>
        public FifoExecutionQueue()
        {
            _scheduleWork = false;
        }

        public void QueueUserWorkItem(WaitCallback callback, object state)
        {
            WorkItem workItem = new WorkItem()
            {
                Callback = callback,
                State = state,
                Context = ExecutionContext.Capture()
            };
            
            lock (_workItems)
            {
                _workItems.Enqueue(workItem);

                if (_delegateQueuedOrRunning)
                    return;

                _delegateQueuedOrRunning = true;
                ThreadPool.UnsafeQueueUserWorkItem(ProcessQueuedItems, null);
            }
        }

        public List<object> ClearQueue()
        {
            List<object> lstRes = new List<object>();
            lock (_workItems)
            {
                foreach ( WorkItem wi in _workItems)
                {
                    lstRes.Add(wi.State);
                }
                _workItems.Clear();
            }
            return lstRes;
        }

        /// <summary>
        /// Process Queued Items includes two different algorithms.
        /// If scheduling is off, work items are taken from the queue and executed one after another until the queue
        /// is empty.  When a work item throws, processing is scheduled again with the Thread Pool, the
        /// FifoExceptionEvent is dispatched if there is a callback, and this loop exits.
        /// If scheduling is on, a single work item is taken from the queue and executed, and processing is then
        /// scheduled again with the Thread Pool.  This prevents a monopolization of a pool thread by the queue.
        /// </summary>
        private void ProcessQueuedItems(object ignored)
        {
            if (_scheduleWork)
            {
                WorkItem workItem;
                lock (_workItems)
                {
                    if (_workItems.Count == 0)
                    {
                        _delegateQueuedOrRunning = false;
                        return;
                    }
                    workItem = _workItems.Dequeue();
                }
                try
                {
                    workItem.Execute();
                }
                catch (Exception e)
                {
                    if (FifoExceptionCallback != null)
                    {
                        FifoExceptionCallback(workItem, e);
                    }
                }
                finally
                {
                    ThreadPool.UnsafeQueueUserWorkItem(ProcessQueuedItems, null);
                }
            }
            else
            {
                while (true)
                {
                    WorkItem workItem;
                    lock (_workItems)
                    {
                        if (_workItems.Count == 0)
                        {
                            _delegateQueuedOrRunning = false;
                            break;
                        }
                        workItem = _workItems.Dequeue();
                    }

                    try
                    {
                        workItem.Execute();
                    }
                    catch (Exception e)
                    {
                        ThreadPool.UnsafeQueueUserWorkItem(ProcessQueuedItems, null);
                        if (FifoExceptionCallback != null)
                        {
                            FifoExceptionCallback(workItem, e);
                        }
                        return;
                    }
                }
            }
        }
    }
}
