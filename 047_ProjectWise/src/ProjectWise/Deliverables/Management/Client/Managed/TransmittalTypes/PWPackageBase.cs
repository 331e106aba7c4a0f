using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Linq;

using BRIRIBEX.Model.Enum;

using BTSTypes;

using Attribute = BTSTypes.Attribute;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
	public abstract class PWPackageBase
	{
		protected PWPackageBase(string bentleyConnectKey, string currentUserEmail)
		{
			// Something a project needs to enable this kind of code bundling
			BentleyConnectKey = bentleyConnectKey;

			// Knowing which user is logged in allows projects to implement different code for different classes of users
			CurrentUserEmail = currentUserEmail;
		}

		// Allows user-agnostic code bundling per project
		public string BentleyConnectKey;

		// allows user specific code bundling (less common), and also used to manage the delegation of transmittals between users
		// also used to directly access attributes on this users project person attributes (set by PW Transmittal Workflow PM users)
		// giving a template user the ability to persist document attributes for their cohort.
		public string CurrentUserEmail { get; protected set; }

		// Fundamental package properties...
		public abstract Guid? Id { get; }
		public abstract string Code { get; }
		public abstract string Subject { get; }
		public abstract string Comment { get; }
		public abstract string Classification { get; }

		// Draft/Issuing type-states
		public abstract DraftIssuingStates DraftIssuingState { get; }

		// Issuing state
		public abstract PWTrExternalPerson IssuedBy { get; }
		public abstract DateTime? IssuedDate { get; }
		public abstract PWScheduleEntry AcknowledgementDueDate { get; }
		public abstract PWScheduleEntry ResponseDueDate { get; }

		// Review of draft state
		public abstract Guid? Reviewer { get; }
		public abstract Guid? SenderForReview { get; }
		public abstract string ReviewComment { get; }

		// Draft or issuing canceled/recalled
		public abstract string RecallReason { get; }
		public abstract DateTime? RecalledDate { get; }
		public abstract PWTrExternalPerson RecalledBy { get; }

		// rejected
		public abstract string RejectReason { get; }
		public abstract DateTime? RejectedDate { get; }
		public abstract PWTrExternalPerson RejectedBy { get; }

		// documents related to other packages
		public abstract IEnumerable<PWRelatedVersion> RelatedVersions { get; }

		protected static PWScheduleEntry ScheduleFrom(ActiveDueDateType? type, DateTime? date, int? reminderDays, int? afterIssueDays)
		{
			if (!type.HasValue)
			{
				return null;
			}
			var reminders = reminderDays ?? -1;
			return new PWScheduleEntry(type, date, afterIssueDays, reminders);
		}

		internal static string GetStringProjectAttribute(IEnumerable<Attribute> projectAttributes, string attributeName, string defaultValue = null)
		{
			if (null == projectAttributes)
			{
				return null;
			}
			var selectAttribute = projectAttributes.FirstOrDefault(x => x.Name == attributeName);
			return selectAttribute != null ? selectAttribute.Value : defaultValue;
		}

		internal static int GetIntProjectAttribute(IEnumerable<Attribute> projectAttributes, string attributeName, int defaultValue)
		{
			if (null == projectAttributes)
			{
				return defaultValue;
			}
			var selectAttribute = projectAttributes.FirstOrDefault(x => x.Name == attributeName);
			int parsed;
			return null != selectAttribute && int.TryParse(selectAttribute.Value, NumberStyles.Any, CultureInfo.InvariantCulture, out parsed) ? parsed : defaultValue;
		}

		internal static Guid GetGuidProjectAttribute(IEnumerable<Attribute> projectAttributes, string attributeName)
		{
			if (null == projectAttributes)
			{
				return Guid.Empty;
			}
			var selectAttribute = projectAttributes.FirstOrDefault(x => x.Name == attributeName);
			return null != selectAttribute && !String.IsNullOrEmpty(selectAttribute.Value) ? Guid.Parse(selectAttribute.Value) : Guid.Empty;
		}

		internal static bool GetBoolProjectAttribute(IEnumerable<Attribute> projectAttributes, string attributeName, bool defaultValue)
		{
			if (null == projectAttributes)
			{
				return defaultValue;
			}
			var selectAttribute = projectAttributes.FirstOrDefault(x => x.Name == attributeName);
			bool parsed;
			return null != selectAttribute && bool.TryParse(selectAttribute.Value, out parsed) ? parsed : defaultValue;
		}
	}
}
