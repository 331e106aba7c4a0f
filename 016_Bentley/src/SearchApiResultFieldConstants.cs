namespace Bentley
{
	/// <summary>
	/// Search Api response fields
	/// </summary>
	public struct SearchApiResultFieldConstants
	{
		public const string GroupsField = "GroupName";
		public const string GroupIdsField = "GroupId";
	}
}
