/*
 * Gives a flat string summary of a project and its organization: the project uri, name and code,
 * and the organization uri and name.
 */
using WSGSharp;

namespace BTSTypes
{
	public class ProjectInfo
	{

		#region Project

		public string ProjectUri { get; set; }

		public string Name { get; set; }

		public string Code { get; set; }

		#endregion Project

		#region Organization

		public string OrganizationUri { get; set; }

		public string OrganizationName { get; set; }

		#endregion Organization
	}
}
