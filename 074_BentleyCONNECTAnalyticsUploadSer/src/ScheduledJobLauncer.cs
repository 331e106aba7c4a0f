/*
 * Decides on each tick whether its wrapped job should start now and, if so, starts it as a task
 * guarded by the job's ScheduledJobRunState. It skips the tick when an earlier task is still
 * running. Otherwise it looks for the first schedule entry whose minute window holds the current
 * local time and whose weekday flags include today. If the last run finished its work, that
 * entry's idle sleep must also have passed. A match starts three steps in order: PreRun, then the
 * job with a time budget reaching the end of the window, then PostRun, which records the outcome.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.UploadPluginCommon;

namespace Bentley.CONNECT.Analytics.UploadService
    {
    internal class ScheduledJobLauncer : IPluginJob
        {
        readonly private IList<ScheduledRuns> m_schedule;
        readonly private TaskFactory m_taskFactory;
        readonly private IPluginJob m_jobToSpawn;

        public ScheduledJobLauncer(IList<ScheduledRuns> schedule, TaskFactory taskFactory, IPluginJob jobToSpawn)
            {
            m_schedule = schedule;
            m_taskFactory = taskFactory;
            m_jobToSpawn = jobToSpawn;
            }

        /// <param name="state">Should be ScheduledJobRunState</param>
        public void Execute(object state)
            {
            // Casts directly, so any other state type throws InvalidCastException.
            var jobRunState = (ScheduledJobRunState)state;

            // Do nothing if the state says the task is already running on Task API.
            DateTime? lastEnd;
            Boolean wasIdle;
            if (jobRunState.IsStillRunning(out lastEnd, out wasIdle))
                {
                this.GetLogger(MethodInfo.GetCurrentMethod()).trace("An instance of a plugin task is still running");
                return;
                }

            // Local time drives the window and weekday tests. UTC is used only for comparing with
            // the last run end, which the run state stores in UTC.
            DateTime now = System.DateTime.Now;
            DateTime nowUtc = DateTime.UtcNow;
            DateTime dtToday = new DateTime(now.Year, now.Month, now.Day);
            TimeSpan timeSpanSinceMidnight = now - dtToday;
            int weekdayIndex = (int)now.DayOfWeek;

            // Run all scheduled tasks immediately if we're within the run time window
            Boolean found = false;
            TimeSpan scheduledLength = TimeSpan.Zero;
            foreach (var schedule in m_schedule)
                {
                // Both bounds are inclusive and measured in fractional minutes since local
                // midnight. A window of 540 to 600 matches from 09:00:00 through exactly 10:00:00,
                // since 10:00:30 gives 600.5.
                if ((timeSpanSinceMidnight.TotalMinutes >= schedule.BeginMinute.Amount) &&
                    (timeSpanSinceMidnight.TotalMinutes <= schedule.EndMinute.Amount))
                    {
                    // For example, Wednesday has DayOfWeek 3, which gives (3+6)%7+1 = 3 and a mask
                    // of 8.
                    var todaysWeeklyMask = (1 << ((weekdayIndex + 6) % 7 + 1)); // Monday = 2 ... Sunday = 128, as in WeekdayFlags
                    if (0 != ((int)schedule.WeekdayFlags & todaysWeeklyMask))
                        {
                        // The sleep applies only after a run that reported its work done, so a run
                        // cut off by its budget is relaunched as soon as the window allows. A
                        // schedule that is still sleeping is skipped and later entries are tried.
                        if (lastEnd.HasValue && wasIdle)
                            {
                            TimeSpan timeSpan = nowUtc - lastEnd.Value;
                            if (timeSpan < TimeSpan.FromMinutes(schedule.SleepOnIdle.Amount))
                                {
                                continue;
                                }
                            }

                        // The budget reaches one minute past EndMinute. With EndMinute 600 and the
                        // time at minute 570.5, the job may run 600 + 1 - 570.5 = 30.5 minutes.
                        scheduledLength = TimeSpan.FromMinutes(schedule.EndMinute.Amount + 1.0 - timeSpanSinceMidnight.TotalMinutes);
                        found = true;
                        break;
                        }
                    }
                }

            if (found)
                {
                this.GetLogger(MethodInfo.GetCurrentMethod()).trace("There are plugin tasks that must be started according to schedule");

                var args = new ScheduledPluginTaskExecutionJob.PluginTaskState { MaxTimeSpan = scheduledLength };
                // PostRun gets the same args object the job fills in, which is how the completion
                // flag reaches the run state.
                ActionAndState[] actions = new ActionAndState[]
                                                    {
                                                    new ActionAndState(jobRunState.PreRun),
                                                    new ActionAndState(m_jobToSpawn.Execute, args),
                                                    new ActionAndState(jobRunState.PostRun, args),
                                                    };

                // Under the run state's lock, a new task starts only if none is stored or the
                // stored one has completed; otherwise the existing task is kept. This covers
                // another tick starting a task between the IsStillRunning check and this point.
                jobRunState.SafelySwapRunningTask(currentTask =>
                    {
                        return ((null == currentTask) || currentTask.IsCompleted) ? m_taskFactory.StartNew(actions) : currentTask;
                    });
                }
            }
        }
    }
