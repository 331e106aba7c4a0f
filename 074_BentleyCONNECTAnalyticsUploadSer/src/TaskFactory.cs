/*
 * Runs delegates on background tasks and tracks every unfinished task so shutdown can wait for
 * them. Each Start method wraps its work into ActionAndState entries and passes them to a
 * TaskMonitor, which runs them in order and then removes its own node from the shared linked list.
 * The list is guarded by locking on itself, and WaitAll waits on a snapshot of it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;

using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.UploadService
    {
    //
    // Task spawn, add-on tracker.
    //
    internal class TaskFactory
        {
        //
        // Each task invokes a list of actions sequentially.
        // Tasks are in tracked in a linked list allowing to look tasks up and block until they have all completed.
        // This class wraps both things together to reduce complexity in the clinets.
        //
	    private readonly LinkedList<Task> m_tasks = new LinkedList<Task> ();

        public Task StartJob (IPluginJob job, object state = null)
            {
            return StartNew (new[] {new ActionAndState (job.Execute, state)});
            }

        public Task StartNew (Action<object> action, object state = null)
            {
            return StartNew (new[] {new ActionAndState (action, state)});
            }

        public Task StartNew (ActionAndState[] actions)
            {
            LinkedListNode<Task> node;

            // The node is added with a null placeholder first because the monitor needs the node
            // before the task exists; the task is only started after the node holds it, so removal
            // can never come before insertion.
            lock (m_tasks)
                node = m_tasks.AddLast ((Task)null);

            var taskMonitor = new TaskMonitor (actions, m_tasks, node);
            var task = new Task (taskMonitor.Execute);

            node.Value = task;

            task.Start ();

            return task;
            }

        public void WaitAll ()
            {
            List<Task> tasks;

            lock (m_tasks)
                tasks = new List<Task> (m_tasks.Where (t => t != null && !t.IsCompleted));

            foreach (var t in tasks)
                t.Wait ();
            }

        //
        // Monitors completion of an individual task, updates the task collection.
        //
        private class TaskMonitor
            {
            private readonly ActionAndState[]                   m_actions;
            private readonly LinkedListNode<Task>               m_node;
            private readonly LinkedList<Task>                   m_tasks;

            public TaskMonitor (ActionAndState[] actions, LinkedList<Task> tasks, LinkedListNode<Task> node)
                {
                m_actions = actions;
                m_tasks = tasks;
                m_node = node;
                }

            public void Execute ()
                {
                foreach (var a in m_actions)
                    {
                    // A failing action is logged and the remaining actions still run.
                    try
                        {
                        a.Action (a.State);
                        }
                    catch (Exception e)
                        {
                        this.GetLogger (MethodBase.GetCurrentMethod ()).error (
                            "Task [{0}.{1}] execution failed. Exception: {2}",
                            a.Action.Target,
                            a.Action.Method.Name,
                            e.Message);
                        }
                    }

                lock (m_tasks)
                    m_tasks.Remove (m_node);
                }
            }
        }
    }
