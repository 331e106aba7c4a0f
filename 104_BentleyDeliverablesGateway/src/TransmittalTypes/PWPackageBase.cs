/*
 * Abstract base for package wrappers, holding the connect key and current user email and declaring
 * the read-only package members that subclasses supply. It also offers static helpers:
 * ScheduleFrom turns stored due-date parts into a PWScheduleEntry, and a set of typed readers
 * looks up a named attribute and falls back to a default. Subclasses pass both identity values
 * through the constructor.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using BRIRIBEX.Model.Enum;
using Attribute = BTSTypes.Attribute;

namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
    public abstract class PWPackageBase
    {
        public string BentleyConnectKey;
        public string CurrentUserEmail { get; protected set; }

        protected PWPackageBase(string bentleyConnectKey, string currentUserEmail)
        {
            BentleyConnectKey = bentleyConnectKey;
            CurrentUserEmail = currentUserEmail;
        }

        /// <summary>
        /// A null type means there is no schedule, so the result is null. A missing reminder count
        /// becomes -1; for example, (ConcreteDate, date, null, 0) produces an entry with reminder
        /// days -1.
        /// </summary>
        protected static PWScheduleEntry ScheduleFrom(ActiveDueDateType? type, DateTime? date, int? reminderDays,
            int? afterIssueDays)
        {
            if (type == null)
                return null;

            var remindDays = reminderDays ?? -1;

            return new PWScheduleEntry(type, date, afterIssueDays, remindDays);
        }

        public abstract Guid? Id { get; }
        public abstract string Code { get; }
        public abstract string Subject { get; }
        public abstract string Comment { get; }
        public abstract string Classification { get; }

        internal static string GetStringProjectAttribute(IEnumerable<Attribute> projectAttributes, string attributeName, string defaultValue = null)
        {
            // A null attribute list returns null, not defaultValue; defaultValue is used only when
            // the list exists but has no attribute with that name. The first attribute whose name
            // equals attributeName is the one used.
            if (projectAttributes == null) return null;
            var attr = projectAttributes.FirstOrDefault(x => x.Name == attributeName);
            return (attr != null) ? attr.Value : defaultValue;
        }

        internal static int GetIntProjectAttribute(IEnumerable<Attribute> projectAttributes, string attributeName, int defaultValue)
        {
            if (projectAttributes == null) return defaultValue;
            var attr = projectAttributes.FirstOrDefault(x => x.Name == attributeName);
            // Parsing uses the invariant culture with NumberStyles.Any, so a value such as "1,000"
            // reads as 1000. A missing or unparsable value gives defaultValue.
            return (attr != null && int.TryParse(attr.Value, NumberStyles.Any, CultureInfo.InvariantCulture, out var result)) ? result : defaultValue;
        }

        internal static Guid GetGuidProjectAttribute(IEnumerable<Attribute> projectAttributes, string attributeName)
        {
            if (projectAttributes == null) return Guid.Empty;
            var attr = projectAttributes.FirstOrDefault(x => x.Name == attributeName);
            // A null list, a missing attribute or an empty value gives Guid.Empty, but a non-empty
            // value that is not a Guid makes Guid.Parse throw FormatException.
            return (attr != null && !string.IsNullOrEmpty(attr.Value)) ? Guid.Parse(attr.Value) : Guid.Empty;
        }

        internal static bool GetBoolProjectAttribute(IEnumerable<Attribute> projectAttributes, string attributeName, bool defaultValue)
        {
            if (projectAttributes == null) return defaultValue;
            var attr = projectAttributes.FirstOrDefault(x => x.Name == attributeName);
            // bool.TryParse accepts "true" or "false" in any letter case; anything else falls back
            // to defaultValue.
            return (attr != null && bool.TryParse(attr.Value, out var result)) ? result : defaultValue;
        }

        public abstract DraftIssuingStates DraftIssuingState { get; }
        public abstract PWTrExternalPerson IssuedBy { get; }
        public abstract DateTime? IssuedDate { get; }
        public abstract PWScheduleEntry AcknowledgementDueDate { get; }
        public abstract PWScheduleEntry ResponseDueDate { get; }
        public abstract Guid? Reviewer { get; }
        public abstract Guid? SenderForReview { get; }
        public abstract string ReviewComment { get; }
        public abstract string RecallReason { get; }
        public abstract DateTime? RecalledDate { get; }
        public abstract PWTrExternalPerson RecalledBy { get; }
        public abstract string RejectReason { get; }
        public abstract DateTime? RejectedDate { get; }
        public abstract PWTrExternalPerson RejectedBy { get; }

        public abstract IEnumerable<PWRelatedVersion> RelatedVersions { get; }
    }
}
