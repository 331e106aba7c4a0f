/*
 * Tracks one scheduled job across launches. It holds the task currently running the job and the
 * start time, end time and completion flag of the last run, all guarded by locking on the
 * instance. ScheduledJobLauncer reads it through IsStillRunning and installs tasks through
 * SafelySwapRunningTask. The task itself calls PreRun first and PostRun last.
 */
using System;
using Parallel = System.Threading.Tasks;

namespace Bentley.CONNECT.Analytics.UploadService
    {
    class ScheduledJobRunState
        {
        private DateTime? m_lastRunStartUtc;
        private DateTime? m_lastRunEndUtc;
        private Boolean m_lastRunIdle;

        public void SafelySwapRunningTask(Func<Parallel.Task, Parallel.Task> swap)
            {
            lock (this)
                {
                m_pluginTask = swap(m_pluginTask);
                }
            }

        Parallel.Task m_pluginTask;
        public Boolean IsStillRunning(out DateTime? lastEnd, out Boolean wasIdle)
            {
            lock (this)
                {
                lastEnd = m_lastRunEndUtc;
                wasIdle = m_lastRunIdle;

                // A stored task that has already completed counts as not running.
                if ((null != m_pluginTask) && (!m_pluginTask.IsCompleted))
                    {
                    return true;
                    }
                }

            return false;
            }

        public void PreRun(object state)
            {
            lock (this)
                {
                m_lastRunStartUtc = DateTime.UtcNow;
                }
            }

        public void PostRun(object state)
            {
            var jobState = (ScheduledPluginTaskExecutionJob.PluginTaskState)state;

            lock (this)
                {
                m_lastRunEndUtc = DateTime.UtcNow;
                // Holds the completion flag that the launcher's idle-sleep test reads on later
                // ticks.
                m_lastRunIdle = jobState.TaskIsComplete;

                // Cleared so the next IsStillRunning call sees no running task, even before the
                // task object reports IsCompleted.
                m_pluginTask = null;
                }
            }
        }
    }
