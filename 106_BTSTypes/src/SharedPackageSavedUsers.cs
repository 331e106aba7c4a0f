/*
 * Each saved user entry for shared packages holds a package direction and a participant linked
 * through a parent-to-child relationship. Its class wrapper passes the client and class name to
 * its base.
 */
using WSGSharp;
using BRIRIBEX.Model.Enum;
using Newtonsoft.Json;

namespace BTSTypes
{
	public class SharedPackageSavedUser : BtsEntity
	{
		public PackageDirectionType PackageType { get; set; }

		[ RelatedClass( "ProjParticipant_SharedPackageSavedUsers__SavedParticipant", "ProjParticipant", Direction.ParentToChild ) ]
		public ProjectParticipant SavedParticipant { get; set; }
	}

	public class SharedPackageSavedUserClass : GetClass< SharedPackageSavedUser >, ISharedPackageSavedUserClass
	{
		public SharedPackageSavedUserClass( Client client, string className ) : base( client, className )
		{
		}
	}
}
