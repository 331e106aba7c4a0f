/*
 * Dialog view model for one schedule line. It turns a ScheduledRuns into bounded, change-notifying
 * values for start and end minute, idle sleep and database utilization, plus weekday flags, and
 * builds a new ScheduledRuns from them on each Model read. Writing Model clamps incoming values to
 * the Min/Max ranges, and change callbacks keep Start strictly below End.
 */
using System;
using System.ComponentModel;
using Bentley.CONNECT.Analytics.UploadPluginCommon;
using Bentley.CONNECT.Analytics.UploadServiceConfigCommon;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel
{
    public class ScheduleLineViewModel : IDialogContentViewModel, INotifyPropertyChanged
    {
        #region data init

        /// <summary>
        /// Copies through the template's Model, so the new line shares no property objects with the
        /// template.
        /// </summary>
        public ScheduleLineViewModel(ScheduleLineViewModel template): this(template.Model)
        {
        }

        public ScheduleLineViewModel(ScheduledRuns model)
        {
            // Minutes of the day: start 0 to 1439 and end 1 to 1440, leaving room for the
            // one-minute gap.
            MinStart = 0;
            MaxStart = 1439.0;
            MinEnd = 1.0;
            MaxEnd = 1440.0;

            MinDbUtilization = 10.0;
            MaxDbUtilization = 100.0;
            MinIdleSleep = 0.2;
            MaxIdleSleep = 10.0;

            // E.g. moving Start to 600 while End is 590 pushes End to 601.
            PropertyWithNotification.InitOn(() => Start, () =>
                {
                    if (Start.Value >= End.Value)
                    {
                        End.Value = Start.Value + 1.0;
                    }
                });

            // E.g. moving End to 100 while Start is 120 pulls Start back to 99.
            PropertyWithNotification.InitOn(() => End, () =>
                {
                    if (Start.Value >= End.Value)
                    {
                        Start.Value = End.Value - 1.0;
                    }
                });

            PropertyWithNotification.InitOn(() => IdleSleep, () => { });

            PropertyWithNotification.InitOn(() => DbUtilization, () => { });

            // Assigned last, because the setter writes the Value of all four properties.
            Model = model;
        }

        public ScheduledRuns Model
        {
            get
            {
                // Each read builds a new object, so later edits do not change a value already
                // returned.
                return new ScheduledRuns()
                {
                    BeginMinute = new Minutes(Start.Value),
                    EndMinute = new Minutes(End.Value),
                    SleepOnIdle = new Minutes(IdleSleep.Value),
                    DbUtilization = DbUtilization.Value,
                    WeekdayFlags = WeekdayFlags
                };
            }
            set
            {
                // E.g. BeginMinute 1500 is clamped to 1439.
                Start.Value = Math.Min(Math.Max(value.BeginMinute.Amount, MinStart), MaxStart);
                // The lower bound is Start+1 rather than MinEnd, so a stored end at or before
                // start becomes start+1; with Start 1439 the result is 1440.
                End.Value = Math.Min(Math.Max(value.EndMinute.Amount, (Start.Value + 1d)), MaxEnd);
                IdleSleep.Value = Math.Min(Math.Max(value.SleepOnIdle.Amount, MinIdleSleep), MaxIdleSleep);
                DbUtilization.Value = Math.Min(Math.Max(value.DbUtilization, MinDbUtilization), MaxDbUtilization);
                WeekdayFlags = value.WeekdayFlags;
            }
        }

        public double MinStart { get; private set; }
        public double MaxStart { get; private set; }
        public double MinEnd { get; private set; }
        public double MaxEnd { get; private set; }
        public double MinDbUtilization { get; private set; }
        public double MaxDbUtilization { get; private set; }
        public double MinIdleSleep { get; private set; }
        public double MaxIdleSleep { get; private set; }

        public PropertyWithNotification<double> Start { get; set; }
        public PropertyWithNotification<double> End { get; set; }
        public PropertyWithNotification<double> IdleSleep { get; set; }
        public PropertyWithNotification<double> DbUtilization { get; set; }
        public WeekdayFlags WeekdayFlags { get; set; }

        #endregion

        public event PropertyChangedEventHandler PropertyChanged;
        protected virtual void OnPropertyChanged(string propertyName)
        {
            var handler = PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }
        /// <summary>
        /// CloseDialog raises this with the dialog result for the host that shows this view model.
        /// </summary>
        public event EventHandler<RequestCloseEventArgs> RequestClose;
        protected virtual void CloseDialog(bool dialogResult)
        {
            var handler = RequestClose;
            if (handler != null)
            {
                handler(this, new RequestCloseEventArgs(dialogResult));
            }
        }
    }
}
