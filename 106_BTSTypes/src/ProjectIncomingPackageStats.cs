/*
 * Holds the incoming-package counters of a project, DueCount and OverdueCount, linked back to
 * Project through Proj_ProjInPckgStats.
 */
using WSGSharp;

namespace BTSTypes
{
	public class ProjectIncomingPackageStats : BtsEntity
	{

		#region Owner Project

		[RelatedClass("Proj_ProjInPckgStats", "Proj", Direction.Backward)]
		public Project Project { get; set; }

		#endregion Owner Project


		#region Related ProjectIncomingStats

		public int DueCount { get; set; }

		public int OverdueCount { get; set; }

		#endregion Related ProjectIncomingStats
	}
}
