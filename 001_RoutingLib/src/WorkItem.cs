/*
 * Pairs a callback with its state and an optional captured execution context, and runs the
 * callback under that context when one is present.
 */
using System.Threading;

namespace RoutingLib
{
    public class WorkItem
    {
        //  WaitCallback is a delegate type
        public WaitCallback Callback;
        public object State;
        public ExecutionContext Context;

        readonly ContextCallback ContextCallback = s => {
            WorkItem workItem = (WorkItem)s;
            workItem.Callback(workItem.State);
        };

        public void Execute()
        {
            // Without a captured context, the callback runs directly under whatever context the
            // calling thread already has.
            if (Context == null)
                Callback(State);
            else
                ExecutionContext.Run(Context, ContextCallback, this);
        }
    }
}
