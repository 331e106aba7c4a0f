using System;

namespace Bentley.CONNECT.Analytics.UploadPluginCommon
    {
    /// <summary>
    /// The days of the week on which a job may run.
    /// </summary>
    [Flags]
    public enum WeekdayFlags
        {
        /// <summary>
        /// No desired scheduling constraints (execute pending jobs immediately).
        /// </summary>
        ExecuteAsap = 0,
        /// <summary>
        /// Mondays are an acceptable day to attempt executing this job on.
        /// </summary>
        Monday = 2,
        /// <summary>
        /// Tuesdays are an acceptable day to attempt executing this job on.
        /// </summary>
        Tuesday = 4,
        /// <summary>
        /// Wednessdays are an acceptable day to attempt executing this job on.
        /// </summary>
        Wednesday = 8,
        /// <summary>
        /// Thursdays are an acceptable day to attempt executing this job on.
        /// </summary>
        Thursday = 16,
        /// <summary>
        /// Fridays are an acceptable day to attempt executing this job on.
        /// </summary>
        Friday = 32,
        /// <summary>
        /// Saturdays are an acceptable day to attempt executing this job on.
        /// </summary>
        Saturday = 64,
        /// <summary>
        /// Sundays are an acceptable day to attempt executing this job on.
        /// </summary>
        Sunday = 128,
        /// <summary>
        /// Indicates all days of the week are acceptable days to attempt executing this job on.
        /// </summary>
        AnyDay = Monday | Tuesday | Wednesday | Thursday | Friday | Saturday | Sunday,
        /// <summary>
        /// Indicates the days of a normal work week are acceptable days to attempt executing this job on.
        /// </summary>
        WorkWeek = Monday | Tuesday | Wednesday | Thursday | Friday,
        }
    }
