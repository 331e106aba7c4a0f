using Bentley.CONNECT.Analytics.UploadClient;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Security.Cryptography;
using System.Xml;

namespace Bentley.CONNECT.Analytics.UploadPluginCommon
    {
    /// <summary>
    /// A structure that is a container a number of minutes.
    /// </summary>
    /// <remarks>
    /// There are many different formats parts of the day may be specified as. This allows decoupling of abstracted services from specialized API calls.
    /// </remarks>
    public struct Minutes
        {
        /// <summary>
        /// Ctor.
        /// </summary>
        public Minutes(double amount)
            : this()
            {
            Amount = amount;
            }

        /// <summary>
        /// The value representing the amount of minutes represented.
        /// </summary>
        public double Amount { get; set; }

        /// <summary>
        /// Gets the textual representation of this value.
        /// </summary>
        /// <returns></returns>
        public override string ToString()
            {
            return Amount.ToString(CultureInfo.InvariantCulture);
            }
        }

    /// <summary>
    /// The scheduling parameters for a task.
    /// </summary>
    public class ScheduledRuns
        {
        /// <summary>
        /// The collection of intended weekdays to execute the job on.
        /// </summary>
        public WeekdayFlags WeekdayFlags { get; set; }

        /// <summary>
        /// The globally local time value which is the first minute a job may begin execution.
        /// </summary>
        public Minutes BeginMinute { get; set; }

        /// <summary>
        /// The globally local time value which is when a job will stop executing and deffer to the next scheduling periord.
        /// </summary>
        public Minutes EndMinute { get; set; }

        /// <summary>
        /// The amount of time which execution must be quiesent before the job ceases execution and defers to the next scheduling period.
        /// </summary>
        public Minutes SleepOnIdle { get; set; }

        /// <summary>
        /// The percentage of database utilization connected services must stay below in order to allow the job to run.
        /// </summary>
        public double DbUtilization { get; set; }
        }

    /// <summary>
    /// UploadPlugin interface.
    /// </summary>
    /// <remarks>
    /// A plugin is provided by a provider and is created by UploadService.
    /// UploadService provides an IConnectedSource, implemented by the
    /// provider in its plugin.
    /// </remarks>
    public interface IUploadPlugin
        {
        /// <summary>
        /// Get the connected source for a given configuration.
        /// </summary>
        /// <param name="configuration">
        /// Parsed XML from UploadServiceSources.xml.
        /// </param>
        /// <returns></returns>
        IConnectedSource GetConnectedSource(XmlNode configuration);

        /// <summary>
        /// Returns the names of the scheduled tasks that plugin wants the system to run once a day at about the same time
        /// </summary>
        /// <returns></returns>
        IList<string> GetScheduledTaskNames();

        }
    }
