/*
 * Converts distribution queue task types to and from the one-character codes stored in the
 * database, and reads database date-times as UTC values.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
	internal static class RecordProcessingTypeExtensions
	{
		/// <summary>
		/// Must stay the exact inverse of GetProcessingType; any enum value without a case throws
		/// KeyNotFoundException rather than writing an unknown code.
		/// </summary>
		public static string ToDbString(this DistributionQueueTaskType distributionQueueTaskType)
		{
			switch (distributionQueueTaskType)
			{
				case DistributionQueueTaskType.SubscriptionChange:
					return "X";
				case DistributionQueueTaskType.TriggerCaptureProcessing:
					return "T";
				case DistributionQueueTaskType.SubscriptionActivation:
					return "!";
				default:
					throw new KeyNotFoundException("processingType");
			}
		}

		/// <summary>
		/// Matching is exact and case-sensitive, so a stored "x" throws KeyNotFoundException just
		/// as an unknown code does.
		/// </summary>
		public static DistributionQueueTaskType GetProcessingType(this DbDataReader reader, int ordinal)
		{
			switch (reader.GetString(ordinal))
			{
				case "X":
					return DistributionQueueTaskType.SubscriptionChange;
				case "T":
					return DistributionQueueTaskType.TriggerCaptureProcessing;
				case "!":
					return DistributionQueueTaskType.SubscriptionActivation;
				default:
					throw new KeyNotFoundException("processingType");
			}
		}

		/// <summary>
		/// Keeps the stored ticks and only relabels them as UTC, with no time-zone conversion: a
		/// value read as 10:00 becomes 10:00 UTC, so the column must already hold UTC.
		/// </summary>
		public static UtcDateTime GetUtcTime(this DbDataReader reader, int ordinal)
		{
			return new UtcDateTime(new DateTime(reader.GetDateTime(ordinal).Ticks, DateTimeKind.Utc));
		}
	}
    
}
