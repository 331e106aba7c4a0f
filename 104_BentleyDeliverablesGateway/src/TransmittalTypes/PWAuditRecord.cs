using System;
using BRIRIBEX.Model.Enum;

namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
    public class PWAuditRecord
    {
        /// <summary>
        /// Gets or sets the user (typically... as an email address...) that created this transmittal.
        /// </summary>
        public string User { get; set; }

        /// <summary>
        /// The target action.
        /// </summary>
        public string Action { get; set; }

        /// <summary>
        /// The date and time of the action.
        /// </summary>
        public DateTime DateTime { get; set; }

        /// <summary>
        /// Additional details in addition to the Action. Details my be HTML markup.
        /// </summary>
        public string Details { get; set; }
    }
}
