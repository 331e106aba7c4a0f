/*
 * Holds the fields shared by package types: identity, subject, issuing state, due-date schedules,
 * and review, recall and rejection details. Its protected helpers let derived classes build
 * schedule entries from stored due-date settings and read typed values from project attribute
 * lists by name. They also map project link invite resolutions to link statuses.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BTSTypes;
using BRIRIBEX.Model.Enum;

namespace TransmittalTypes
{
    public class PWPackageBase
    {
        public string BentleyConnectKey;
        public Guid? Id;
        public string Code;
        public string Subject;
        public string Comment;
        public string Classification;
        public DraftIssuingStates DraftIssuingState;
        public PWTrExternalPerson IssuedBy;
        public DateTime? IssuedDate;
        public PWScheduleEntry AcknowledgementDueDate;
        public PWScheduleEntry ResponseDueDate;

        public Guid? Reviewer;
        public Guid? SenderForReview;
        public string ReviewComment;
        public string CurrentUserEmail;

        public DateTime? RecalledDate { get; set; }
        public PWTrExternalPerson RecalledBy { get; set; }
        public string RecallReason;

        public DateTime? RejectedDate { get; set; }
        public PWTrExternalPerson RejectedBy { get; set; }
        public string RejectReason;

        public PWPackageBase(string bentleyConnectKey, string subject, PWScheduleEntry acknowledgementDueDate, PWScheduleEntry responseDueDate)
        {
            BentleyConnectKey = bentleyConnectKey;
            Subject = subject;
            AcknowledgementDueDate = acknowledgementDueDate;
            ResponseDueDate = responseDueDate;
        }

        /// <summary>
        /// Returns null when no due-date type is set. Before issue, any type other than FixedDate
        /// becomes a relative entry counted in days after issue; otherwise, and for every issued
        /// package, the entry holds the concrete date. Example: not issued, a non-fixed type,
        /// afterIssueDays 5 and reminderDays null give NumDays 5, ReminderNumDays -1 and Date null.
        /// The relative case reads afterIssueDays.Value, so it must be supplied there.
        /// </summary>
        protected static PWScheduleEntry ScheduleFrom(
            ActiveDueDateType? type,
            DateTime? date,
            int? reminderDays,
            int? afterIssueDays,
            bool isIssued)
        {
            if (!type.HasValue)
            {
                return null;
            }

            var reminderNumDays = reminderDays ?? -1;

            return !isIssued && type != ActiveDueDateType.FixedDate
                ? new PWScheduleEntry(afterIssueDays.Value, reminderNumDays)
                : new PWScheduleEntry(date, reminderNumDays);
        }

        protected static string GetStringProjectAttribute(
            IEnumerable<BTSTypes.Attribute> projectAttributes,
            string attributeName,
            string defaultValue = null)
        {
            // The first attribute with a matching name wins; a missing one yields defaultValue.
            var attribute = projectAttributes.FirstOrDefault(x => x.Name == attributeName);
            return attribute != null ? attribute.Value : defaultValue;
        }

        protected static int GetIntProjectAttribute(
            IEnumerable<BTSTypes.Attribute> projectAttributes,
            string attributeName,
            int defaultValue)
        {
            var attribute = projectAttributes.FirstOrDefault(x => x.Name == attributeName);
            
            // Parsing uses NumberStyles.Any with the invariant culture, so "1,000" gives 1000; a
            // missing or unparsable value returns defaultValue.
            if (attribute == null || !int.TryParse(attribute.Value, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out var value))
            {
                return defaultValue;
            }
            
            return value;
        }

        protected static Guid GetGuidProjectAttribute(IEnumerable<BTSTypes.Attribute> projectAttributes, string attributeName)
        {
            var attribute = projectAttributes.FirstOrDefault(x => x.Name == attributeName);
            // Missing or empty values give Guid.Empty; a non-empty value that is not a valid GUID
            // makes Guid.Parse throw FormatException.
            return attribute == null || string.IsNullOrEmpty(attribute.Value) ? Guid.Empty : Guid.Parse(attribute.Value);
        }

        /// <summary>
        /// Never returns null: no resolution means Pending, the four known resolutions map by name,
        /// and any other value throws NotSupportedException.
        /// </summary>
        protected static ProjectLinkStatus? ConvertResolutionToStatus(ProjectLinkInviteResolution? resolution)
        {
            if (!resolution.HasValue)
            {
                return ProjectLinkStatus.Pending;
            }

            switch (resolution.Value)
            {
                case ProjectLinkInviteResolution.Accepted:
                    return ProjectLinkStatus.Accepted;
                case ProjectLinkInviteResolution.Rejected:
                    return ProjectLinkStatus.Rejected;
                case ProjectLinkInviteResolution.Deleted:
                    return ProjectLinkStatus.Deleted;
                case ProjectLinkInviteResolution.Overdue:
                    return ProjectLinkStatus.Overdue;
                default:
                    throw new NotSupportedException();
            }
        }
    }
}
