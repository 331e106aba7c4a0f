/*
 * Checks when ScheduledJobLauncer hands a job to a task. That happens only on a weekday and minute
 * range allowed by a ScheduledRuns entry, and, once a run reports its task complete, not again
 * until SleepOnIdle minutes have passed. That wait is kept in a ScheduledJobRunState shared across
 * launches. Each launch builds a fresh launcher over one schedule, executes it with a TaskFactory
 * and waits for all tasks before the job's counters are read. The windows are built from
 * DateTime.Now, so each test sets them around the local clock at the time it runs.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using Bentley.CONNECT.Analytics.UploadPluginCommon;
using Xunit;

namespace Bentley.CONNECT.Analytics.UploadService.Tests
{
    public class ScheduledJobLauncerTests
    {
        /// <summary>
        /// Counts runs, keeps the last MaxTimeSpan, and reports TaskIsComplete as CompletesTask
        /// says; the launcher uses that report to decide whether to sleep.
        /// </summary>
        private class CountingJob : IPluginJob
        {
            public int Runs;
            public TimeSpan MaxTimeSpan;
            public bool CompletesTask = true;

            public void Execute(object state)
            {
                // The launcher passes a PluginTaskState as the job's state object.
                var taskState = (ScheduledPluginTaskExecutionJob.PluginTaskState)state;
                Runs++;
                MaxTimeSpan = taskState.MaxTimeSpan;
                taskState.TaskIsComplete = CompletesTask;
            }
        }

        /// <summary>
        /// Plugin, connected source and sink factory in one object; each pop is counted and reports
        /// end of stream without pushing anything.
        /// </summary>
        private class EmptyQueue : IUploadPlugin, IConnectedSource, IPayloadSinkFactory
        {
            public int Pops;
            public IConnectedSource GetConnectedSource(XmlNode configuration) { return this; }
            public IList<string> GetScheduledTaskNames() { return new string[0]; }
            public void RunScheduledTask(string taskName, IProjectServiceStatusProvider statusProvider, out bool taskIsComplete) { throw new NotSupportedException(); }
            /// <summary>
            /// Reporting end of stream is what tells the upload job that the queue was empty.
            /// </summary>
            public void PopOutgoingItems(uint maxCount, IPayloadSink sink, out bool eos) { Pops++; eos = true; }
            public int BentleyProductId => 1016;
            public long BentleySiteId => 0;
            public IPayloadSink CreateSink(int productId) { return null; }
            public void Dispose() { }
        }

        /// <summary>
        /// Maps the local day to its WeekdayFlags value for building windows that do or don't
        /// include today.
        /// </summary>
        private static WeekdayFlags Today()
        {
            switch (DateTime.Now.DayOfWeek)
            {
                case DayOfWeek.Monday: return WeekdayFlags.Monday;
                case DayOfWeek.Tuesday: return WeekdayFlags.Tuesday;
                case DayOfWeek.Wednesday: return WeekdayFlags.Wednesday;
                case DayOfWeek.Thursday: return WeekdayFlags.Thursday;
                case DayOfWeek.Friday: return WeekdayFlags.Friday;
                case DayOfWeek.Saturday: return WeekdayFlags.Saturday;
                default: return WeekdayFlags.Sunday;
            }
        }

        /// <summary>
        /// Returns the job's total runs, not the runs of this launch, so tests that reuse a job see
        /// cumulative counts.
        /// </summary>
        private static int Launch(ScheduledRuns run, CountingJob job, ScheduledJobRunState state = null)
        {
            var factory = new TaskFactory();
            var launcher = new ScheduledJobLauncer(new List<ScheduledRuns> { run }, factory, job);
            launcher.Execute(state ?? new ScheduledJobRunState());
            factory.WaitAll();
            return job.Runs;
        }

        private static ScheduledRuns AllDay(WeekdayFlags days, double sleepOnIdle = 0)
        {
            // Minutes 0 to 1439 cover the whole day.
            return new ScheduledRuns { WeekdayFlags = days, BeginMinute = new Minutes(0), EndMinute = new Minutes(1439), SleepOnIdle = new Minutes(sleepOnIdle) };
        }

        [Fact]
        public void JobInsideItsWindowRunsUntilTheWindowEnds()
        {
            var job = new CountingJob();

            Assert.Equal(1, Launch(AllDay(Today()), job));

            double minutesToEnd = 1440 - DateTime.Now.TimeOfDay.TotalMinutes;
            // MaxTimeSpan is the time left until the window ends; at 18:00, for example, about 360
            // minutes; the range tolerates up to a minute less.
            Assert.InRange(job.MaxTimeSpan.TotalMinutes, minutesToEnd - 1, minutesToEnd + 0.1);
        }

        [Fact]
        public void JobOnAnotherDayWaits()
        {
            // Every day except today.
            Assert.Equal(0, Launch(AllDay(WeekdayFlags.AnyDay & ~Today()), new CountingJob()));
        }

        [Fact]
        public void JobOutsideItsHoursWaits()
        {
            // Half a day away, wrapped into 0 to 1439: at 03:00 (minute 180) the window is minutes
            // 900 to 901, that is 15:00 to 15:01.
            double away = (DateTime.Now.TimeOfDay.TotalMinutes + 720) % 1440;
            var run = new ScheduledRuns { WeekdayFlags = WeekdayFlags.AnyDay, BeginMinute = new Minutes(away), EndMinute = new Minutes(away + 1) };

            Assert.Equal(0, Launch(run, new CountingJob()));
        }

        [Fact]
        public void JobThatFoundNothingToDoSleepsBeforeItRunsAgain()
        {
            var state = new ScheduledJobRunState();
            var job = new CountingJob { CompletesTask = true };
            // This first launch runs once and completes its task, which starts the idle sleep kept
            // in the shared state.
            Launch(AllDay(WeekdayFlags.AnyDay, sleepOnIdle: 60), job, state);

            // Still within the 60-minute sleep, so no new run and the total stays 1.
            Assert.Equal(1, Launch(AllDay(WeekdayFlags.AnyDay, sleepOnIdle: 60), job, state));
            // With SleepOnIdle at zero, the same state allows a run at once, so the total becomes
            // 2.
            Assert.Equal(2, Launch(AllDay(WeekdayFlags.AnyDay, sleepOnIdle: 0), job, state));
        }

        [Fact]
        public void QueuePushThatFoundTheQueueEmptySleepsBeforeItRunsAgain()
        {
            var queue = new EmptyQueue();
            // The queue acts both as the plugin and as the sink factory; at most 100 items per
            // pop.
            var push = new QueueUploadJob(queue, new XmlDocument().CreateElement("source"), queue, 100);
            var state = new ScheduledJobRunState();
            // Two launches share one state; the first pop finds end of stream, which puts the
            // second launch inside the idle sleep.
            for (int i = 0; i < 2; i++)
            {
                var factory = new TaskFactory();
                new ScheduledJobLauncer(new List<ScheduledRuns> { AllDay(WeekdayFlags.AnyDay, sleepOnIdle: 60) }, factory, push).Execute(state);
                factory.WaitAll();
            }

            // Only the first launch popped.
            Assert.Equal(1, queue.Pops);
        }

        [Fact]
        public void JobThatHadMoreToDoRunsAgainAtOnce()
        {
            var state = new ScheduledJobRunState();
            var job = new CountingJob { CompletesTask = false };
            // A run that leaves its task incomplete starts no idle sleep.
            Launch(AllDay(WeekdayFlags.AnyDay, sleepOnIdle: 60), job, state);

            // So the next launch runs it again despite SleepOnIdle 60.
            Assert.Equal(2, Launch(AllDay(WeekdayFlags.AnyDay, sleepOnIdle: 60), job, state));
        }
    }
}
