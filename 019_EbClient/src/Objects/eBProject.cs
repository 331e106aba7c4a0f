/*
 * Holds one project entity, which eBProjectAccessHelper registers under the class name "Project"
 * rather than "eBProject"; it inherits Code, Id, Name and ScopeId from BaseObject.
 */
using WSGSharp;

namespace Eb.Client.Objects
    {
    /// <summary>
    /// Sample implementation of the Project WSG class contract.
    /// </summary>
	public class eBProject : BaseObject
		{		
		public int? ClassId { get; set; }
		public string ClassName { get; set; }
		public bool? InDefaultScope { get; set; }
		public bool? InDefaultVisibleScope { get; set; }
		public bool? IsTemplate { get; set; }
		public string ResponsibleOrgCode { get; set; }
		public int? ResponsibleOrgId { get; set; }
		public string ScopeName { get; set; }
		public string Status { get; set; }
		}
	}
