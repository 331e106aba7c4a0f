/*
 * Holds the outgoing-package counters of a project, due and overdue counts for packages and for
 * drafts, linked back to Project through Proj_ProjOPStats.
 */
using WSGSharp;

namespace BTSTypes
{
	public class ProjectOutgoingPackageStats : BtsEntity
	{

		#region Owner Project

		[RelatedClass("Proj_ProjOPStats", "Proj", Direction.Backward)]
		public Project Project { get; set; }

		#endregion Owner Project


		#region Related ProjectStats

		public int DueCount { get; set; }

		public int OverdueCount { get; set; }

		public int DraftsDueCount { get; set; }

		public int DraftsOverdueCount { get; set; }

		#endregion Related ProjectStats
	}
}
