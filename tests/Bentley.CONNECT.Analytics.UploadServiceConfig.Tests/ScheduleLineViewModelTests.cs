/*
 * Tests how ScheduleLineViewModel edits one ScheduledRuns. Its edited values come back through
 * Model, and a start or end that crosses the other bound moves that bound. Out-of-range inputs are
 * clamped, and a line built from another line keeps its schedule.
 */
using Bentley.CONNECT.Analytics.UploadPluginCommon;
using Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel;
using Xunit;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.Tests
{
    public class ScheduleLineViewModelTests
    {
        /// <summary>
        /// Builds a work-week schedule from minute amounts; idle sleep and database utilization
        /// default to 1 and 50.
        /// </summary>
        private static ScheduledRuns Runs(double begin, double end, double idle = 1, double util = 50)
        {
            return new ScheduledRuns { WeekdayFlags = WeekdayFlags.WorkWeek, BeginMinute = new Minutes(begin), EndMinute = new Minutes(end), SleepOnIdle = new Minutes(idle), DbUtilization = util };
        }

        [Fact]
        public void InputBecomesTheScheduledRuns()
        {
            var line = new ScheduleLineViewModel(Runs(60, 120));
            line.Start.Value = 480;
            line.End.Value = 1020;
            line.IdleSleep.Value = 2.5;
            line.DbUtilization.Value = 40;

            var runs = line.Model;

            Assert.Equal(480, runs.BeginMinute.Amount);
            Assert.Equal(1020, runs.EndMinute.Amount);
            Assert.Equal(2.5, runs.SleepOnIdle.Amount);
            Assert.Equal(40, runs.DbUtilization);
            // Weekday flags are not edited, so they pass through unchanged from the constructor's
            // ScheduledRuns.
            Assert.Equal(WeekdayFlags.WorkWeek, runs.WeekdayFlags);
        }

        [Fact]
        public void StartAtOrAfterTheEndMovesTheOtherEnd()
        {
            var line = new ScheduleLineViewModel(Runs(60, 120));

            // Start 200 passes the end of 120, so the end moves to 201; End 100 then falls before
            // start 200, so the start moves to 99, one minute clear of it.
            line.Start.Value = 200;
            Assert.Equal(201, line.End.Value);

            line.End.Value = 100;
            Assert.Equal(99, line.Start.Value);
        }

        [Fact]
        public void ValuesOutsideTheirRangesAreBroughtIn()
        {
            // Traced: begin -5 becomes 0, end 2000 becomes 1440, idle 0 becomes 0.2 and
            // utilization 500 becomes 100.
            var runs = new ScheduleLineViewModel(Runs(-5, 2000, idle: 0, util: 500)).Model;

            Assert.Equal(0, runs.BeginMinute.Amount);
            Assert.Equal(1440, runs.EndMinute.Amount);
            Assert.Equal(0.2, runs.SleepOnIdle.Amount);
            Assert.Equal(100, runs.DbUtilization);
        }

        [Fact]
        public void CopyOfALineKeepsItsSchedule()
        {
            var copy = new ScheduleLineViewModel(new ScheduleLineViewModel(Runs(30, 90))).Model;
            Assert.Equal(30, copy.BeginMinute.Amount);
            Assert.Equal(90, copy.EndMinute.Amount);
        }
    }
}
