using BRIRIBEX.Model.Enum;
using System;

namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers
{
    /// <summary>
    /// Container for the audit trail details that would be presented in exports.
    /// </summary>
    public class AuditTrailRecord
    {
        /// <summary>
        /// Gets or sets the user name.
        /// </summary>
        /// <value>The name of the user.</value>
        public string UserName { get; set; }

        /// <summary>
        /// Gets or sets the action.
        /// </summary>
        /// <value>The action.</value>
        public string Action { get; set; }

        /// <summary>
        /// Gets or sets the time stamp in UTC.
        /// Calculated as DateTime.SpecifyKind(time, DateTimeKind.Utc). 
        /// </summary>
        /// <value>The time stamp in UTC.</value>
        public DateTime TimeStamp { get; set; }

        /// <summary>
        /// Gets or sets the details.
        /// </summary>
        /// <value>The details.</value>
        public string Details { get; set; }

        public string TimeSortKey { get; set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="AuditTrailRecord" /> class.
        /// </summary>
        /// <param name="name">The name.</param>
        /// <param name="time">The time.</param>
        /// <param name="operation">The operation.</param>
        /// <param name="details">The details.</param>
        public AuditTrailRecord(string name, DateTime time, AuditOperationType operation, string details)
        {
            this.UserName = name;
            this.TimeStamp = DateTime.SpecifyKind(time, DateTimeKind.Utc);
            this.TimeSortKey = time.Ticks.ToString("D20");
            this.Action = AuditTrailCollector.GetOperationName(operation);
            this.Details = details;
        }
    }
}
