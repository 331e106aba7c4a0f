/*
 * Maps each of ten revision record origins to a one-character database code and back, and throws
 * on anything unmapped in either direction.
 */
using System.Collections.Generic;
using System.Data.Common;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
	internal static class RevisionRecordOriginExtensions
	{
		/// <summary>
		/// Each code must stay unique and match its case in GetEventOrigin, because a row written
		/// with one code is read back through that switch; an origin with no case throws
		/// KeyNotFoundException.
		/// </summary>
		public static string ToDbString(this RevisionRecordOrigin eventOrigin)
		{
			switch (eventOrigin)
			{
				case RevisionRecordOrigin.Delete:
					return "D";
				case RevisionRecordOrigin.Insert:
					return "I";
				case RevisionRecordOrigin.Empty:
					return "E";
				case RevisionRecordOrigin.Snapshot:
					return "S";
				case RevisionRecordOrigin.Update:
					return "U";
				case RevisionRecordOrigin.Add:
					return "+";
				case RevisionRecordOrigin.Remove:
					return "-";
				case RevisionRecordOrigin.Replace:
					return "*";
				case RevisionRecordOrigin.Hierarchy:
					return "H";
				case RevisionRecordOrigin.Ownership:
					return "W";
				default:
					throw new KeyNotFoundException("eventOrigin");
			}
		}

		/// <summary>
		/// The column is read as a string and matched exactly, so a lowercase "d" or any other
		/// unlisted value throws KeyNotFoundException rather than mapping to an origin.
		/// </summary>
		public static RevisionRecordOrigin GetEventOrigin(this DbDataReader reader, int ordinal)
		{
			switch (reader.GetString(ordinal))
			{
				case "D":
					return RevisionRecordOrigin.Delete;
				case "I":
					return RevisionRecordOrigin.Insert;
				case "E":
					return RevisionRecordOrigin.Empty;
				case "S":
					return RevisionRecordOrigin.Snapshot;
				case "U":
					return RevisionRecordOrigin.Update;
				case "+":
					return RevisionRecordOrigin.Add;
				case "-":
					return RevisionRecordOrigin.Remove;
				case "*":
					return RevisionRecordOrigin.Replace;
				case "H":
					return RevisionRecordOrigin.Hierarchy;
				case "W":
					return RevisionRecordOrigin.Ownership;
				default:
					throw new KeyNotFoundException("eventOrigin");
			}
		}
	}
    
}
